/*
 * Wraps the Windows multimedia timer: the static constructor asks winmm for 1 ms timer resolution
 * before any call to GetTime, and GetTime then returns the millisecond count from timeGetTime,
 * which callers subtract to measure intervals.
 */
using System;
using System.Runtime.InteropServices;

namespace RentaTo
{
	internal class HighPrecisionTimer
	{

		[DllImport("winmm.dll")]
		private static extern MMRESULT timeBeginPeriod(UInt32 uPeriod);

		[DllImport("winmm.dll")]
		private static extern UInt32 timeGetTime();

        // MMRESULT constant
        private enum MMRESULT : uint {
          TIMERR_NOERROR = 0,          /* no error */
          TIMERR_BASE    = 96 ,
          TIMERR_NOCANDO = (TIMERR_BASE + 1)  /* request not completed */
        }


        private HighPrecisionTimer()
        {
		}

        static private UInt32 precision;

        static private UInt32 Precision 
        {
            get { return precision; }
            set
             {
                // The field is updated only when winmm accepts the period; on failure precision
                // keeps its old value, which is 0 at first.
                MMRESULT result = timeBeginPeriod( value );
                if ( result != MMRESULT.TIMERR_NOERROR )
                    return;
                precision = value;
            }
        }
        
		internal static UInt32 GetTime()
		{
			return timeGetTime();
		}

        static HighPrecisionTimer()
        {
            Precision = 1;
        }

	}
}
