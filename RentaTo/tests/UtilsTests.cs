/*
 * Exercises the small utility classes: stopwatch-style timing, periodic and one-shot timers,
 * random integers, strings and codes, a line reader that can wrap, a CPU usage counter,
 * marker-based substring extraction and argument contract checks. Tests that swap the shared
 * random generator for a FixedRandom restore a real Random in finally, so later tests do not get
 * fixed draws.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace RentaTo.Tests
{
    public class UtilsTests
    {
        [Fact]
        public void TimingUtilsMeasuresASleepInBothModes()
        {
            // Both constructor forms must measure the same sleep.
            foreach (TimingUtils timing in new[] { new TimingUtils(), new TimingUtils(true) })
            {
                timing.Start();
                Thread.Sleep(120);
                uint ms = timing.Stop();
                // The lower bound of 110 leaves room for timer granularity below the 120 ms sleep;
                // the upper bound tolerates a loaded machine.
                Assert.InRange(ms, 110u, 2000u);
            }
        }

        [Fact]
        public void TimerUtilsFiresPeriodicallyOrOnce()
        {
            int periodic = 0, once = 0;
            TimerUtils p = new TimerUtils(20), o = new TimerUtils(20);
            // A 20 ms period over 300 ms gives about 15 calls; the range 3 to 20 tolerates
            // scheduling delays, and Interlocked covers callbacks running on other threads.
            p.Start(state => Interlocked.Increment(ref periodic));
            o.StartNoPeriodic(state => Interlocked.Increment(ref once));
            Thread.Sleep(300);
            p.Dispose();
            o.Dispose();
            Assert.InRange(periodic, 3, 20);
            Assert.Equal(1, once);
            // A negative interval is rejected when Start runs, not at construction, and a null
            // callback is rejected too.
            Assert.Throws<ArgumentException>(() => new TimerUtils(-1).Start(state => { }));
            Assert.Throws<ArgumentException>(() => p.Start(null));
        }

        [Fact]
        public void RandomUtilsStaysInBoundsAndReachesTheLastValues()
        {
            // The upper bound is exclusive, so (5, 8) yields 5 to 7, and a maximum below the
            // minimum, as in (5, 3), yields the minimum.
            for (int i = 0; i < 200; i++)
                Assert.InRange(RandomUtils.GenerateInteger(5, 8), 5, 7);
            Assert.Equal(5, RandomUtils.GenerateInteger(5, 3));
            string s = RandomUtils.GenerateString(300);
            Assert.Equal(300, s.Length);
            Assert.True(s.All(c => (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z')), s);
            Assert.Equal("", RandomUtils.GenerateString(0));
            Assert.Throws<ArgumentOutOfRangeException>(() => RandomUtils.GenerateEmail(0));
            try
            {
                // Every draw at the top of its range: the last letters and the last language.
                RandomUtils.ResetRandomObj(new FixedRandom((min, max) => max - 1));
                // Drawing max - 1 every time picks the last uppercase letter and the last entry of
                // GenerateLcid's list.
                Assert.Equal("ZZ", RandomUtils.GenerateString(2));
                Assert.Equal("1055", RandomUtils.GenerateLcid());
                // Answering 0 to the two-way draw selects lowercase, so the top letter draw now
                // gives "z".
                RandomUtils.ResetRandomObj(new FixedRandom((min, max) => max == 2 ? 0 : max - 1));
                Assert.Equal("zz", RandomUtils.GenerateString(2));
            }
            finally
            {
                RandomUtils.ResetRandomObj(new Random());
            }
        }

        [Fact]
        public void FileUtilsRepeatsOrReadsToTheEnd()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "one\ntwo\n");
            FileUtils f = new FileUtils(file);
            // ReadTextFile() wraps to the first line after the last one. After three reads the
            // position is just past "one", so ReadTextFileToEnd returns the rest, "two\n".
            Assert.Equal(new[] { "one", "two", "one" }, new[] { f.ReadTextFile(), f.ReadTextFile(), f.ReadTextFile() });
            Assert.Equal("two\n", f.ReadTextFileToEnd());
            // After reading to the end, the next read starts at the first line again; with false
            // there is no wrap, and past the last line null is returned.
            Assert.Equal("one", f.ReadTextFile(false));
            Assert.Equal("two", f.ReadTextFile(false));
            Assert.Null(f.ReadTextFile(false));
            f.Dispose();
            File.Delete(file);
            // An empty path throws ArgumentException, and a path whose file was deleted throws
            // FileNotFoundException.
            Assert.Throws<ArgumentException>(() => new FileUtils(""));
            Assert.Throws<FileNotFoundException>(() => new FileUtils(file));
        }

        [Fact]
        public void PerfCounterReadsTheProcessorLoad()
        {
            // Read twice, and both readings must fall within 0 to 100.
            Assert.InRange(PerfCounter.CpuUsage, 0, 100);
            Assert.InRange(PerfCounter.CpuUsage, 0, 100);
        }

        [Fact]
        public void GetSubStringWalksTheMatches()
        {
            int pos = 0;
            // Returns the text between the next start and end markers from pos and moves pos past
            // the end marker: "]" sits at index 4, so pos becomes 5.
            Assert.Equal("1", CommonUtils.GetSubString("x=[1] y=[2] z=[]", "[", "]", ref pos));
            Assert.Equal(5, pos);
            Assert.Equal("2", CommonUtils.GetSubString("x=[1] y=[2] z=[]", "[", "]", ref pos));
            // The empty "[]" yields null and sets pos to -1, which ends the walk.
            Assert.Null(CommonUtils.GetSubString("x=[1] y=[2] z=[]", "[", "]", ref pos));
            Assert.Equal(-1, pos);
            // Without pos, the first match is returned, and an empty one gives null.
            Assert.Equal("1", CommonUtils.GetSubString("x=[1] y=[2]", "[", "]"));
            Assert.Null(CommonUtils.GetSubString("a[]b", "[", "]"));
            // The length form takes up to three characters after the marker, or fewer at the end
            // of the string: "12345" gives "123" and "45" gives "45".
            Assert.Equal("123", CommonUtils.GetSubString("id=12345", "id=", 3));
            Assert.Equal("45", CommonUtils.GetSubString("id=45", "id=", 3));
        }

        [Fact]
        public void ContractChecksThrow()
        {
            // A null string or null object throws ArgumentException, and a false range condition
            // throws ArgumentOutOfRangeException; passing checks return silently.
            Assert.Throws<ArgumentException>(() => ProgrammingByContract.Arguments.CheckStringEmpty("F", null));
            Assert.Throws<ArgumentException>(() => ProgrammingByContract.Arguments.CheckObjectNull("F", null));
            Assert.Throws<ArgumentOutOfRangeException>(() => ProgrammingByContract.Arguments.RangeCheck("F", false));
            ProgrammingByContract.Arguments.CheckStringEmpty("F", "x");
            ProgrammingByContract.Arguments.RangeCheck("F", true);
        }
    }
}
