/*
 * Reports total CPU use as a truncated integer percentage from one read-only processor counter
 * created lazily; the first sample reads 0.
 */
using System.Diagnostics;

namespace RentaTo
{
	/// <summary>
	/// Summary description for PerfCounter.
	/// </summary>
	public class PerfCounter
	{
		private static PerformanceCounter perfCounter;
		private PerfCounter() {}
			
		public static int CpuUsage
		{
			get
			{
				if (perfCounter == null)
				{
					perfCounter = new PerformanceCounter("Processor", "% Processor Time", "_Total", true);
				}
				return (int)perfCounter.NextValue();
			}
		}
	}
}
