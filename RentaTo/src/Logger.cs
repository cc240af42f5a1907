/*
 * Writes a stress test's raw measurements, errors and result lines to three files in a StressLog
 * folder under the user profile. The tmp directory is used instead when the profile variable is
 * empty. The constructor only builds the paths from the test case name and a timestamp. Each file
 * is created on its first write, and Dispose closes those that were opened.
 */
using System;
using System.IO;
using System.Collections;
using System.Globalization;

namespace RentaTo
{
	/// <summary>
	/// Summary description for Logger.
	/// </summary>
	public class Logger
	{
		const string resultFile = "Results_";
		const string rawDataFile = "RawData_";
		const string errorFile = "Errors_";
		const string logDir = "\\StressLog";
        const string formater = "s";        

		StreamWriter writer;
		StreamWriter errorWriter;
		StreamWriter resultWriter;
        string logFullDir;
        string strFilePath;
        string strErrorFilePath;
        string strResultFilePath;
        string strLogPath = System.Environment.GetEnvironmentVariable("USERPROFILE");
		public Logger(string strTestCase)
		{
			//look for user name's my document
			if(strLogPath == null || strLogPath.Length < 1) 
			{
				strLogPath = System.Environment.GetEnvironmentVariable("tmp");
			}
			string timeStamp = System.DateTime.Now.ToString(formater, DateTimeFormatInfo.InvariantInfo);
            // The sortable "s" timestamp contains colons, so they become dashes: "T14:05:09" turns
            // into "T14-05-09". Because the error and result names prefix this whole tail, test
            // "Login" produces names like "Errors_RawData_Login...T14-05-09.txt".
            string fileNameTail = rawDataFile + strTestCase + timeStamp.Replace(":","-");
            string errorFileName = errorFile+fileNameTail;
            string resultFileName = resultFile + fileNameTail;

            fileNameTail += ".csv";
            errorFileName += ".txt";
            resultFileName += ".txt";
			logFullDir = strLogPath+logDir;
			if (!Directory.Exists(logFullDir))
			{
				Directory.CreateDirectory(logFullDir);
			}
			 strFilePath = Path.Combine(logFullDir, fileNameTail);
            strErrorFilePath = Path.Combine(logFullDir, errorFileName);
            strResultFilePath = Path.Combine(logFullDir, resultFileName);
		}


		public void LogRawData(ArrayList list)
		{
			// Locking on this makes the lazy file creation happen once when several threads log at
			// the same moment. The writes themselves are then serialized by locking the writer.
			lock(this)
			{
				if (writer == null)
				{
					writer = File.CreateText(strFilePath);
				}
			}
			lock(writer)
			{
				foreach (PerfData data in list)
				{					
					// Writes one CSV row per PerfData in the order method name, latency, data
					// length, rps. The file has no header line.
					writer.WriteLine("{0},{1},{2},{3}", data.methodName, data.latency, data.dataLen, data.rps);
				}
			}
		}

		public void LogError(string description)
		{
			lock(this)
			{
				if (errorWriter == null)
				{
					errorWriter = File.CreateText(strErrorFilePath);
				}
			}
			lock(errorWriter)
			{				
				errorWriter.WriteLine("{0} - {1}", DateTime.Now.ToString(), description);				
			}
		}

		public void LogResults(string description)
		{
			lock(this)
			{
				if (resultWriter == null)
				{
					resultWriter = File.CreateText(strResultFilePath);
				}
			}
			lock(resultWriter)
			{				
				resultWriter.WriteLine("{0}", description);				
			}
		}

		public void Dispose()
		{
			if (writer != null)
			{
				writer.Close();
			}

			if (errorWriter != null) 
			{
				errorWriter.Close();
			}

			if (resultWriter != null) 
			{
				resultWriter.Close();
			}
		}
	}
}
