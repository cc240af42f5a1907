/*
 * Reads a text file line by line or all at once through one reader opened in the constructor. That
 * reader is reopened lazily after being closed. Line reads can wrap back to the first line at end
 * of file. Reading to the end closes the reader, so the next call starts from the beginning.
 */
using System.IO;
using System.Reflection; 


namespace RentaTo
{
	/// <summary>
	/// Summary description for FileUtils.
	/// </summary>
	public class FileUtils
	{
		
		private TextReader m_textReader = null;
		private string m_fileName = null;
		public FileUtils(string fileName)
		{
			ProgrammingByContract.Arguments.CheckStringEmpty(MethodBase.GetCurrentMethod().Name, fileName);
			m_fileName = fileName;
			if (m_textReader == null)
			{
				m_textReader = File.OpenText(fileName);
			}			
		}
		
        public string ReadTextFile(bool bRepeat)
		{
			string data = null;
			if (m_textReader == null)
			{
				m_textReader = File.OpenText(m_fileName);
			}

			data = m_textReader.ReadLine();
			if (data == null) 
			{
				// With bRepeat set, the file is reopened and its first line is returned. An empty
				// file still yields null, so loops calling this must check for it.
				if (bRepeat)
				{
					//chekcs if its the end of file
					m_textReader.Close();
					m_textReader = null;
					m_textReader = File.OpenText(m_fileName);
					data = m_textReader.ReadLine();
				}
			}

			return data;
		}

		public string ReadTextFile()
		{
			return ReadTextFile(true);
		}
		public string ReadTextFileToEnd()
		{
			string data = null;
			if (m_textReader == null)
			{
				m_textReader = File.OpenText(m_fileName);
			}
			data = m_textReader.ReadToEnd();
			m_textReader.Close();
			m_textReader = null;

			return data;
		}

		public void Dispose()
		{
			if (m_textReader != null)
			{
				
				m_textReader.Close();
				m_textReader = null;
			}
		}
	}
}
