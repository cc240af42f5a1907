/*
 * Holds one measurement (method name, latency, data length and rps), which Logger.LogRawData
 * writes as a CSV row.
 */
namespace RentaTo
{
	/// <summary>
	/// Summary description for PerfData.
	/// </summary>
	public class PerfData
	{
		public string methodName;
		public int latency;
		public int dataLen;
		public ushort rps;
		public PerfData(string methodName, int latency, int dataLen, ushort rps)
		{
			this.methodName = methodName;
			this.latency = latency;
			this.dataLen = dataLen;
			this.rps = rps;
		}
	}
}
