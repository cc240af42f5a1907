/*
 * Reads named application settings through one shared AppSettingsReader. Mail and service settings
 * are exposed as string properties, and typed getters cover any other key. Each access calls the
 * reader again. A missing or mistyped key surfaces as the reader's exception, except in
 * GetPercentiles, which falls back to a default list.
 */
using System;
using System.Configuration;
using System.Collections;

namespace RentaTo
{
	/// <summary>
	/// Summary description for ConfigManage.
	/// </summary>
	public class ConfigManage
	{
		private static AppSettingsReader m_SettingReader = new AppSettingsReader();
    	/// <summary>
    	/// Separator between the entries of the Percentiles setting.
    	/// </summary>
    	private const char chPercentileDelimator = ';';
        

		public static string SmtpServer
		{
			get
			{
				return (string)m_SettingReader.GetValue("SmtpServer", typeof(string));
			}
		}
		public static string SmtpAuth
		{
			get
			{
				return (string)m_SettingReader.GetValue("SmtpAuth", typeof(string));
			}
		}
		public static string SmtpPort
		{
			get
			{
				return (string)m_SettingReader.GetValue("SmtpPort", typeof(string));
			}
		}

		public static string SendUsing
		{
			get
			{
				return (string)m_SettingReader.GetValue("SendUsing", typeof(string));
			}
		}

		public static string CharSet
		{
			get
			{
				return (string)m_SettingReader.GetValue("CharSet", typeof(string));
			}
		}
		public static string EmailFrom
		{
			get
			{
				return (string)m_SettingReader.GetValue("EmailFrom", typeof(string));
			}
		}
		public static string EmailReplyTo
		{
			get
			{
				return (string)m_SettingReader.GetValue("EmailReplyTo", typeof(string));
			}
		}
		public static string CopyRightYear
		{
			get
			{
				return (string)m_SettingReader.GetValue("CopyRightYear", typeof(string));
			}
		}
		public static string RemoteClientWebService
		{
			get
			{
				return (string)m_SettingReader.GetValue("RemoteClientWebService", typeof(string));
			}
		}

		/// <summary>
		/// Parses the Percentiles setting as semicolon-separated integers, so "90; 50" yields [90,
		/// 50]. If the key is missing or any piece fails to parse, the partial list is discarded
		/// and [95, 75] is returned. An empty piece from a trailing semicolon counts as a failed
		/// parse.
		/// </summary>
		public static ArrayList GetPercentiles()
		{
			ArrayList retVal = new ArrayList();
			try
			{
				string val = GetStringValue("Percentiles");
				string[] percentiles = val.Split(new char[]{chPercentileDelimator});
				foreach (string s in percentiles)
				{
					retVal.Add(int.Parse(s.Trim()));
				}
			}
			catch
			{ 
				retVal.Clear();
				retVal.Add(95); 
				retVal.Add(75); 
			}
			return retVal;
		}
		public static int GetIntValue(string name)
		{
			return (int)m_SettingReader.GetValue(name, typeof(int));
		}

		public static string GetStringValue(string name)
		{
			return (string)m_SettingReader.GetValue(name, typeof(string));
		}

		public static bool GetBooleanValue(string name)
		{
			return (bool)m_SettingReader.GetValue(name, typeof(bool));
		}
	}
}
