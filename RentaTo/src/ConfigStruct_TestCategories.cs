/*
 * Declares serializable data holders for a test configuration, plus the string constants that name
 * its elements and attributes. TestCategories holds login ID bounds, thread settings and lists of
 * categories, login pages, test case assemblies and user configurations. TestPath and SinglePath
 * hold per-path settings and request lists. The classes carry only fields and empty constructors.
 * Every list is created at construction, so none starts out null.
 */
using System;
using System.Collections;
using System.Xml.Serialization;

namespace RentaTo
{
	/// <summary>
	/// Summary description for TestCaseData.
	/// </summary>
	[Serializable]
	public class TestCaseAssembly
	{
		/// <summary>
		/// These field names are spelled exactly like the DllName, DllType and DllThreadName
		/// constant values.
		/// </summary>
		public string name;
		public string type;
		public string threadName;
		public TestCaseAssembly(){}		
	}

	/// <summary>
	/// Summary description for constants.
	/// </summary>
	public class ConfigConstants
	{
		public const string testConfigName = "TestConfig";
		public const string categoryThreadAffinity = "ThreadRelatedToCategory";
		public const string UserConfigName = "UserConfig";
		public const string TestCaseAssemblyName = "TestCaseAssembly";
		public const string DllName = "name";
		public const string DllType = "type";
		public const string DllThreadName = "threadName";
		public const string PPLoginName = "PPLogin";
		public const string PPIDStart = "ppIDStart";
		public const string PPIDEnd = "ppIDEnd";
		public const string PPPageExt = "ppext";
		public const string PPIDRandom = "random";
		public const string PathName = "path";
		public const string CategoryName = "category";
		public const string PercentageName = "percentage";
		public const string CommentName = "comment";
		public const string QueryStringName = "QueryString";
		public const string CookieName = "Cookie";
		public const string ResourceFileName = "ResourceFile";
		public const string UrlName = "URL";
		public const string HTTPHeader = "HTTPHeader";
		public const string PostName = "PostData";
		public const string HiddenInputName = "HiddenInput";
		public const string HttpVersion = "HttpVersion";
		public const string UserAgent = "User-Agent";
		public const string Referer = "Referer";
        public const string Accept = "Accept";
		/// <summary>
		/// Two attribute names for post data entries. Because the array is static readonly rather
		/// than const, its elements can still be changed at run time.
		/// </summary>
		public static readonly string[] PostDataNames = new string[]{
			"value",
			"type"
		};
		public const string AttributeName = "name";
		private ConfigConstants(){}
	}

	[Serializable]
	public class PostDataType
	{
		public string name;
		public string data;
		public E_DataType needData;
		public PostDataType(){}
	}
	[Serializable]
	public class SinglePath
	{
		public string comment;
		public string url;		
        /// <summary>
        /// Each list starts empty, so a new SinglePath can be filled without null checks.
        /// </summary>
        public ArrayList hiddenInputData = new ArrayList();
		public ArrayList postData = new ArrayList();
		public ArrayList queryString = new ArrayList();
		public ArrayList cookies = new ArrayList();
		public ArrayList webRequestProperty = new ArrayList();
        public ArrayList resourceFileList = new ArrayList();
		public SinglePath(){}
	}

	[Serializable]
	public class TestPath
	{
		public string comment;
		public float threadsRatio;
		public int threadsLeft;
		public int percentage = 50;		
		public string urlRoot = null;		
        /// <summary>
        /// The Synchronized wrapper serializes single calls such as Add across threads, but
        /// enumerating the list still requires a lock on its SyncRoot.
        /// </summary>
        public ArrayList pathList = ArrayList.Synchronized(new ArrayList());
				
		public TestPath(){}
	}

	[Serializable]
	public class TestCategories
	{
        public int ppUserIDStart;
        public int ppUserIDEnd;
        public string ppLoginPageExt;
        public string ppLoginPageRoot;
		public int m_iGarraBexThreads;
		public int maxPercentage = 50;		
		public bool ppUserIDRandom =true;
        public bool threadRelatedToCategory = false;
		public Hashtable m_GarraBexThreadNames = new Hashtable();
		/// <summary>
		/// Like pathList, these lists are synchronized per call only; a loop over them needs its
		/// own lock.
		/// </summary>
		public ArrayList categoryList = ArrayList.Synchronized(new ArrayList());
		public ArrayList PPLoginPages = ArrayList.Synchronized(new ArrayList());
		public ArrayList TestCaseDlls = ArrayList.Synchronized(new ArrayList());
        public ArrayList UserConfigList = ArrayList.Synchronized(new ArrayList());

		public TestCategories(){}
	}
}
