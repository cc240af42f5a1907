/*
 * Measures elapsed milliseconds between Start and Stop, using the Windows performance counter when
 * built with true and otherwise the winmm-based HighPrecisionTimer. Start must come before Stop,
 * and each Stop measures from the most recent Start.
 */
using System.Runtime.InteropServices;

namespace RentaTo
{
    public class TimingUtils
    {
        protected class QueryPerfCounter
        {
            [DllImport("KERNEL32")]
            private static extern bool QueryPerformanceCounter( out long lpPerformanceCount );
            
            [DllImport("Kernel32.dll")]
            private static extern bool QueryPerformanceFrequency(out long lpFrequency);

            private long start;
            private long stop;
            private long frequency;
            /// <summary>
            /// Scales counter seconds to nanoseconds.
            /// </summary>
            private decimal multiplier;

            public QueryPerfCounter()
            {
                QueryPerformanceFrequency(out frequency);
                multiplier = 1000000000m;    //nanoseconds per second
            }

            public void Start()
            {
                QueryPerformanceCounter(out start);
            }
        
            public void Stop()
            {
                QueryPerformanceCounter(out stop);
            }

            public double DurationInNanosec(int iterations)
            {
                // The result is ticks × 1e9 / ticks-per-second / iterations: 25,000 ticks at a
                // frequency of 10,000,000 with 1 iteration give 2,500,000 ns.
                return ((stop - start) * (double)multiplier) / frequency / iterations;
            }

            public double DurationInMinisec(int iterations)
            {
                // Dividing nanoseconds by 1,000,000 gives milliseconds, so 2,500,000 ns becomes
                // 2.5.
                return DurationInNanosec(iterations) / 1000000.0;
            }
        }

        private QueryPerfCounter m_queryPerfCounter = null;
        private bool m_bUseQueryPerfCounter = false;

        public TimingUtils()
        {
            
        }

        public TimingUtils(bool useQueryPerfCounter)
        {
            m_bUseQueryPerfCounter = useQueryPerfCounter;
            if (m_bUseQueryPerfCounter)
            {
                // Only this constructor creates the counter, so the default constructor always
                // times with HighPrecisionTimer.
                m_queryPerfCounter = new QueryPerfCounter();
            }
        }

        public void Start()
        {
            if (m_queryPerfCounter != null)
            {
                m_queryPerfCounter.Start();
            }
            else
            {
                //use high precision time counter as default
                m_uiRequestStart = HighPrecisionTimer.GetTime();
            }
        }

        public uint Stop()
        {
            uint uiResult;

            if (m_queryPerfCounter != null)
            {
                m_queryPerfCounter.Stop();
                // The cast truncates the fraction, so 2.5 ms is reported as 2.
                uiResult = (uint)m_queryPerfCounter.DurationInMinisec(1);
            }
            else
            {
                //high precision timer
                uiResult = HighPrecisionTimer.GetTime() - m_uiRequestStart;
            }

            return uiResult;
        }

        /// <summary>
        /// Holds the timeGetTime value captured by Start on the HighPrecisionTimer path.
        /// </summary>
        private uint m_uiRequestStart = 0;
    }
}
