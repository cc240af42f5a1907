/*
 * Checks Percentile over twenty PerfData latencies: nearest-rank values for all requests,
 * per-method breakdowns sorted by name, the tab-separated table built from both, and the rejection
 * of percentiles outside 0 to 100.
 */
using System;
using System.Collections;
using System.Linq;
using Xunit;

namespace RentaTo.Tests
{
    public class PercentileTests
    {
        // Latencies 1..20, shuffled, alternating between the methods "b" and "a".
        private static ArrayList Data()
        {
            var list = new ArrayList();
            // Even latencies go to "b" and odd ones to "a", so "a" holds 1, 3, …, 19 and "b" holds
            // 2, 4, …, 20.
            foreach (int latency in new[] { 7, 20, 1, 14, 3, 18, 9, 12, 5, 16, 2, 19, 11, 4, 17, 6, 13, 8, 15, 10 })
                list.Add(new PerfData(latency % 2 == 0 ? "b" : "a", latency, 100, 0));
            return list;
        }

        [Fact]
        public void NearestRankValuesAndTheTablesSortedByName()
        {
            // The repeated 95 should be dropped while the given order is kept.
            var percentiles = new ArrayList { 95, 50, 95, 100, 1 };
            var all = new ArrayList();
            Percentile.GetPercentileAllRequests(Data(), percentiles, all, false);
            var r = (PercentileResults)Assert.Single(all);
            Assert.Equal(new[] { 95, 50, 100, 1 }, r.m_percentileArray.Cast<PercentileResult>().Select(p => p.m_iPercentile));
            // Nearest rank over the sorted 1..20: 95th is rank ceil(0.95 × 20) = 19, giving 19;
            // 50th is rank 10, giving 10; 1st is rank ceil(0.2) = 1, giving 1. For "a", 50th is
            // rank 5 of its ten values, giving 9.
            Assert.Equal(new[] { 19f, 10f, 20f, 1f }, r.m_percentileArray.Cast<PercentileResult>().Select(p => p.m_flResult));
            Assert.Equal(new object[] { 1f, 20f, 20 }, new object[] { r.m_flMin, r.m_flMax, r.m_iCount });

            // The table starts with the all-requests entry, and the breakdown appends one row per
            // method name.
            var table = new ArrayList(all);
            Percentile.GetPercentileBreakdown(Data(), percentiles, table, false);
            // Every percentile header takes "th", so 1 appears as "1th".
            Assert.Equal(
                "Percentiles\t95th\t50th\t100th\t1th\tmin\tmax\tcount\r\n" +
                "All Requests (latency in ms)\t19\t10\t20\t1\t1\t20\t20\r\n" +
                "a\t19\t9\t19\t1\t1\t19\t10\r\n" +
                "b\t20\t10\t20\t2\t2\t20\t10\r\n",
                Percentile.ConstructPercentileResults(table, false));
        }

        [Fact]
        public void NegativeOrTooLargePercentileThrows()
        {
            // A negative value throws InvalidOperationException from the all-requests call, and a
            // value above 100 throws ArgumentException from the breakdown.
            Assert.Throws<InvalidOperationException>(() => Percentile.GetPercentileAllRequests(Data(), new ArrayList { 50, -5 }, new ArrayList(), false));
            Assert.Throws<ArgumentException>(() => Percentile.GetPercentileBreakdown(Data(), new ArrayList { 101 }, new ArrayList(), false));
        }

        [Fact]
        public void GetPercentilesFallsBackTo95And75()
        {
            Assert.Equal(new ArrayList { 95, 75 }, ConfigManage.GetPercentiles());
        }
    }
}
