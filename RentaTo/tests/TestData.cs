using System;
using System.IO;
using Xunit;

// PathConfig, the passport list and RandomUtils hold static state shared by all tests.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RentaTo.Tests
{
    /// <summary>A Random whose draws a function gives from the asked range.</summary>
    public class FixedRandom : Random
    {
        private readonly Func<int, int, int> draw;
        public FixedRandom(Func<int, int, int> draw) { this.draw = draw; }
        public override int Next(int minValue, int maxValue) { return draw(minValue, maxValue); }
    }

    public static class TestData
    {
        /// <summary>Writes a test-path file and loads it with PathConfig.Process.</summary>
        public static TestCategories Load(string xml)
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "<?xml version=\"1.0\"?>" + xml);
            PathConfig.Process(file);
            File.Delete(file);
            return PathConfig.m_TestCategories;
        }
    }
}
