using System;
using System.Xml;
using System.Xml.XPath;
using System.Collections;
using System.Globalization;
using System.Threading;

namespace RentaTo
{
	/// <summary>
	///    @doc  PathConfig
	///    @module | This module contains routines to retrieve test path configurations 
	///			   for GarraBex.
	/// </summary>
	public class PathConfig{

		private static XPathDocument doc;
		private static XPathNavigator nav;

		public static TestCategories m_TestCategories= new TestCategories();
		private static int  iLoginPageIndex = 0;
		private static XmlDocument myXmlDocument = new XmlDocument();
		private static ArrayList   PPOccupiedList = ArrayList.Synchronized(new ArrayList());
		
		private static string name;
		
		/// <summary>
		///	   @mfunc void | PathConfig | Process | Method to initialize the test paths. 
		///			The method parse the configuration file and initializes 
		///			test cases.
		///	<nl>@parm string | fileName | Configuration file name in XML
		/// </summary>
		public static void Process(string fileName){
			// Starts from a fresh TestCategories, so a second call to Process never mixes in
			// categories, login pages, user settings or assemblies from an earlier file.
			ClearTables();
			doc = new XPathDocument(fileName);
			nav = doc.CreateNavigator();
		
			// The walk must run before the distribution step, because the thresholds are computed
			// from the complete list of parsed categories.
			RecursiveWalk(nav);
			// This step is where threadRelatedToCategory is read, so a TestConfig element anywhere
			// in the file must already have been parsed.
			AdjustLoadDirstribution();
			// Login pages are built only after the whole file is read, because the PPLogin
			// attributes give the id range and the extension.
			AddPPPages();
		}

		///<summary>
		///
		///	@method void | PathConfig | AdjustThreads | Method to calcucate how many threads each test category
		//		   should run
		///</summary>
		public static void AdjustThreads() {
			//remove any old threads association
			m_TestCategories.m_GarraBexThreadNames.Clear();

			// With thread affinity the distribution step leaves each percentage unchanged, so this
			// is the plain sum of all category percentages.
			int maxThreads = m_TestCategories.maxPercentage;

			foreach(TestPath tp in m_TestCategories.categoryList) {
				
				if (m_TestCategories.threadRelatedToCategory) {
					//Calculate the thread ratio for each test categories
					tp.threadsRatio = (float) tp.percentage/(float) maxThreads;
				
					//calculate the number of threads each test category should run
					if (m_TestCategories.m_iGarraBexThreads <= 0) {
						throw new ApplicationException(string.Format("GarraBex threads is less than 0 -- {0}", m_TestCategories.m_iGarraBexThreads));
					}
					// The + 0.5 rounds to the nearest thread count. Example: percentages 50, 30
					// and 20 with 10 threads give 5, 3 and 2. Rounding means the counts need not
					// add up to the thread total.
					tp.threadsLeft = (int)(m_TestCategories.m_iGarraBexThreads * tp.threadsRatio + 0.5);
				}
			}
		}

		public static void ClearTables() {
			if (m_TestCategories != null) {
				m_TestCategories.categoryList.Clear();
				m_TestCategories.PPLoginPages.Clear();
				m_TestCategories.UserConfigList.Clear();
				m_TestCategories.TestCaseDlls.Clear();
                m_TestCategories = null;
			}
			// The round-robin login page index starts again for the new file.
			iLoginPageIndex = 0;

			m_TestCategories = new TestCategories();
		}

		/// <summary>
		/// Pre-order walk: an element is handled before its children, so a category exists before
		/// its path children are parsed, and a path exists before its URL and data children.
		/// </summary>
		public static void RecursiveWalk(XPathNavigator nav) {
			TestPath tp;

			switch (nav.NodeType) {
				case (XPathNodeType.Element):
					name = nav.LocalName;

					switch (name) {
						case "category":
							ProcessCategory(nav);
							break;
						case "PPLogin":
							ProcessPPLoginPages(nav);
							break;
						case "TestCaseAssembly":
							ProcessTestCaseDlls(nav);
							break;
						case "TestConfig":
							ProcessThreadCategoryAffinity(nav);
							break;
						case "UserConfig":
							ProcessUserConfig(nav);
							break;
						default:
							// Any element not listed above is attached to the most recently parsed
							// category. At least one category element must therefore come before
							// such elements in document order.
							tp = ((TestPath) m_TestCategories.categoryList[m_TestCategories.categoryList.Count - 1]);
							ProcessNodes(nav, tp);
							break;
					}
					break;
				case (XPathNodeType.Text):
					break;
				default:
					break;
			}

			if (nav.MoveToFirstChild()) {
				do {
					RecursiveWalk(nav);
				} while (nav.MoveToNext());
				// Moves back to the parent so the caller's navigator is in the same place when its
				// own MoveToNext continues.
				nav.MoveToParent();
			}
		}

		/// <summary>
		/// Returns every data value for the given name, in file order. It returns null, not an
		/// empty array, when no UserConfig entry has that name.
		/// </summary>
		public static string[] GetUserConfig(string name) {
			int size = 0;

			//Find out how many UserConfig elements with matching name
			foreach(PostDataType pd in m_TestCategories.UserConfigList) {
				if (pd.name == name) {
					size ++;
				}
			}

			if (size == 0) {
				return null;
			}

			// Two passes: the first counts matches so the array can be sized exactly, and the
			// second fills it.
			string[] retString = new String[size];

			size = 0;
			foreach(PostDataType pd in m_TestCategories.UserConfigList) {
				if (pd.name == name) {
					retString[size] = pd.data;
					size ++;
				}
			}

			return retString;
		}

		/// <summary>
		/// Returns the first matching value, or null when there is none.
		/// </summary>
		public static string GetSingleUserConfig(string name) {
			string retString = null;
			string[] val = GetUserConfig(name);
			if (val != null)
				retString = val[0];

			return retString;
		}

		/// <summary>
		/// The element's text becomes the login page root. Ids, the random flag and the extension
		/// are only overwritten when the attribute is present and non-empty.
		/// </summary>
		private static void ProcessPPLoginPages(XPathNavigator nav) {
			string val = null;

			m_TestCategories.ppLoginPageRoot = nav.Value;
			if (nav.HasAttributes) {
				val = nav.GetAttribute("ppIDStart", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					m_TestCategories.ppUserIDStart = Int32.Parse(val);
				}
				
				val = nav.GetAttribute("ppIDEnd", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					m_TestCategories.ppUserIDEnd = Int32.Parse(val);
				}

				val = nav.GetAttribute("random", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					m_TestCategories.ppUserIDRandom = bool.Parse(val);
				}

				val = nav.GetAttribute("ppext", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					m_TestCategories.ppLoginPageExt = val;
				}
			}
		}

		private static void ProcessThreadCategoryAffinity(XPathNavigator nav) {
			string val = null;

			if (nav.HasAttributes) {
				val = nav.GetAttribute("ThreadRelatedToCategory", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					// The comparison ignores case. Any other value leaves the flag as it was, so
					// the setting can only be switched on here.
					if (string.Compare(val, "true", true, CultureInfo.InvariantCulture) == 0) {
						m_TestCategories.threadRelatedToCategory = true;
					}
				}
			}
		}

		private static void ProcessUserConfig(XPathNavigator nav) {
			PostDataType pd = new PostDataType();
			string val = null;

			if (nav.HasAttributes) {
				val = nav.GetAttribute("name", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					pd.name = val;
				}
				val = nav.GetAttribute(ConfigConstants.PostDataNames[0], nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					pd.data = val;
				}

				// An entry is added only when the element has at least one attribute.
				m_TestCategories.UserConfigList.Add(pd);
			}
		}

		private static void ProcessTestCaseDlls(XPathNavigator nav) {
			TestCaseAssembly tca = new TestCaseAssembly();
			string val = null;

			if (nav.HasAttributes) {
				val = nav.GetAttribute("name", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					tca.name = val;
				}
				val = nav.GetAttribute("type", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					tca.type = val;
				}
				val = nav.GetAttribute("threadName", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					tca.threadName = val;
				}

				m_TestCategories.TestCaseDlls.Add(tca);
			}
		}

		private static void ProcessCategory(XPathNavigator nav) {
			TestPath tp = new TestPath();
			string val;

			if (nav.HasAttributes) {
				val = nav.GetAttribute("comment", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					tp.comment = val;
				}
				val = nav.GetAttribute("percentage", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					tp.percentage = Int32.Parse(val);
				}

				// A category with no attributes is not added, and later path elements then attach
				// to the previous category.
				m_TestCategories.categoryList.Add(tp);
			}
		}

		private static void ProcessNodes(XPathNavigator nav, TestPath testPath) {
			// PostData is the default, so elements that set no other source fill the last PostData
			// entry.
			E_DataSource ds = E_DataSource.PostData;

			switch (nav.LocalName) {
				case "path": //"path":
					testPath.pathList.Add(new SinglePath());
					break;
				case "URL":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).url = nav.Value;
					break;
				case "PostData":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).postData.Add(new PostDataType());
					break;
				case "QueryString":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).queryString.Add(new PostDataType());
					ds = E_DataSource.QueryString;
					break;
				case "Cookie":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).cookies.Add(new PostDataType());
					ds = E_DataSource.Cookie;
					break;
				case "HiddenInput":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).hiddenInputData.Add(new PostDataType());
					ds = E_DataSource.HiddenInput;
					break;
				case "ResourceFile":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).resourceFileList.Add(new PostDataType());
					ds = E_DataSource.ResourceFile;
					break;
				case "HttpVersion":
				case "HTTPHeader":
				case "User-Agent":
					((SinglePath) testPath.pathList[testPath.pathList.Count-1]).webRequestProperty.Add(new PostDataType());
					ds = E_DataSource.HTTPHeader;
					break;
			}

			string val;

			if (nav.HasAttributes) {
				SinglePath sp = (SinglePath) testPath.pathList[testPath.pathList.Count-1];

				val = nav.GetAttribute("name", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					switch (ds) {
						case E_DataSource.PostData:
							((PostDataType) sp.postData[sp.postData.Count-1]).name = val;
							break;
						case E_DataSource.QueryString:
							((PostDataType) sp.queryString[sp.queryString.Count-1]).name = val;
							break;
						case E_DataSource.Cookie:
							((PostDataType) sp.cookies[sp.cookies.Count-1]).name = val;
							break;
						case E_DataSource.HiddenInput:
							((PostDataType) sp.hiddenInputData[sp.hiddenInputData.Count-1]).name = val;
							break;
						case E_DataSource.HTTPHeader:
							((PostDataType) sp.webRequestProperty[sp.webRequestProperty.Count-1]).name = val;
							break;
						case E_DataSource.ResourceFile:
							((PostDataType) sp.resourceFileList[sp.resourceFileList.Count-1]).name = val;
							break;
					}

				}

				// PostDataNames[1] marks the value as ExternalData. Only post data, query strings
				// and cookies accept it.
				val = nav.GetAttribute(ConfigConstants.PostDataNames[1], nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					switch (ds) {
						case E_DataSource.PostData:
							((PostDataType) sp.postData[sp.postData.Count-1]).data = val;
							((PostDataType) sp.postData[sp.postData.Count-1]).needData = E_DataType.ExternalData;
							break;
						case E_DataSource.QueryString:
							((PostDataType) sp.queryString[sp.queryString.Count-1]).data = val;
							((PostDataType) sp.queryString[sp.queryString.Count-1]).needData = E_DataType.ExternalData;
							break;
						case E_DataSource.Cookie:
							((PostDataType) sp.cookies[sp.cookies.Count-1]).data = val;
							((PostDataType) sp.cookies[sp.cookies.Count-1]).needData = E_DataType.ExternalData;
							break;
					}

				}

				// This is read after the ExternalData attribute. When both are present, the
				// RawData value and type replace the earlier ones. Headers and resource files get
				// the value without a data type.
				val = nav.GetAttribute(ConfigConstants.PostDataNames[0], nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					switch (ds) {
						case E_DataSource.PostData:
							((PostDataType) sp.postData[sp.postData.Count-1]).data = val;
							((PostDataType) sp.postData[sp.postData.Count-1]).needData = E_DataType.RawData;
							break;
						case E_DataSource.QueryString:
							((PostDataType) sp.queryString[sp.queryString.Count-1]).data = val;
							((PostDataType) sp.queryString[sp.queryString.Count-1]).needData = E_DataType.RawData;
							break;
						case E_DataSource.Cookie:
							((PostDataType) sp.cookies[sp.cookies.Count-1]).data = val;
							((PostDataType) sp.cookies[sp.cookies.Count-1]).needData = E_DataType.RawData;
							break;
						case E_DataSource.HiddenInput:
							((PostDataType) sp.hiddenInputData[sp.hiddenInputData.Count-1]).data = val;
							((PostDataType) sp.hiddenInputData[sp.hiddenInputData.Count-1]).needData = E_DataType.RawData;
							break;
						case E_DataSource.HTTPHeader:
							((PostDataType) sp.webRequestProperty[sp.webRequestProperty.Count-1]).data = val;
							break;
						case E_DataSource.ResourceFile:
							((PostDataType) sp.resourceFileList[sp.resourceFileList.Count-1]).data = val;
							break;
					}
				}

				val = nav.GetAttribute("comment", nav.NamespaceURI);
				if (val != null && val.Length > 0) {
					// Spaces become underscores, so the comment is a single token.
					sp.comment = val.Replace(" ", "_");
				}
			}
		}

		/// <summary>
		/// Splits on ';' and stops at the first empty segment. Only trimmed entries longer than 4
		/// characters are kept.
		/// </summary>
		private static void AddPath(string str, ArrayList list) {
			String[] myArray = str.Split(new Char [] {';'});
			for (int i = 0; ((i < myArray.Length) && (myArray[i].Length > 0)); i ++) {
				if (myArray[i].Trim().Length > 4) {
					list.Add(myArray[i].Trim());
				}
			}
		}
		
		/// <summary>
		/// Turns the category percentages into descending cumulative thresholds used by
		/// GetCategory.
		/// </summary>
		private static void AdjustLoadDirstribution() {
			ArrayList delay = new ArrayList();

			foreach(TestPath tp in m_TestCategories.categoryList){
				// Zero-weight categories are removed rather than kept as empty bands. They are
				// collected first because the list cannot be changed while it is being enumerated.
				if (tp.percentage == 0) {
					delay.Add(tp);
				}

				if (tp.percentage < 0) {
					throw new ArgumentOutOfRangeException(tp.comment + " - Category percentage should not be negative - " + tp.percentage);
				}

			}

			foreach(TestPath tp in delay) {
				m_TestCategories.categoryList.Remove(tp);
			}

			m_TestCategories.maxPercentage = 0;

			foreach(TestPath tp in m_TestCategories.categoryList) {
				m_TestCategories.maxPercentage += tp.percentage;
			}

            int index = 0;
            int previous = 0;
            int upperBound = m_TestCategories.maxPercentage;

            // Example: percentages 50, 30 and 20 (total 100) become thresholds 100, 50 and 20. The
            // last category owns draws up to 20, the second owns 21 to 50, and the first owns the
            // rest.
            foreach(TestPath tp in m_TestCategories.categoryList) {
				//ignore the calculation if using category runs on seperate threads
				//we need random numbers for category load density
				if (m_TestCategories.threadRelatedToCategory) {
					continue;
				}
				index = tp.percentage;
				tp.percentage = upperBound - previous;
				previous = index;
				upperBound = tp.percentage;
			}

			// After conversion, every threshold must be positive for the band search in
			// GetCategory to work.
			foreach(TestPath tp in m_TestCategories.categoryList){
				if (tp.percentage <= 0) {
					throw new ArgumentOutOfRangeException(tp.comment + " - Category percentage should be > 0 - " + tp.percentage);
				}
			}
		}

		private static void AddPPPages() {
			string ppPage = null;

			// Nothing is added unless ppUserIDEnd is positive. Example: root "login", ids 3 to 5
			// and extension ".asp" produce login3.asp, login4.asp and login5.asp.
			for(int i=m_TestCategories.ppUserIDStart; 
				        i<=m_TestCategories.ppUserIDEnd 
						&& m_TestCategories.ppUserIDEnd > 0; 
						i++) {
				ppPage = m_TestCategories.ppLoginPageRoot.Trim() + i.ToString() + m_TestCategories.ppLoginPageExt;
				m_TestCategories.PPLoginPages.Add(ppPage);
			}
		}

		/// <summary>
		/// A negative ppUserId takes the next page in round-robin order and writes its index back.
		/// A non-negative ppUserId always returns that same page.
		/// </summary>
		public static string GetPPPath(TestCategories testCategories, ref int ppUserId) {
			string s;

			if (testCategories.PPLoginPages.Count == 0) {
				return null;
			}

			if (ppUserId < 0) {
				// iLoginPageIndex is static and shared by all callers, so reading and advancing it
				// happen under one lock.
				lock(testCategories.PPLoginPages.SyncRoot) {
					//Get current login page
					if (iLoginPageIndex < testCategories.PPLoginPages.Count) {
						s = (string) testCategories.PPLoginPages[iLoginPageIndex];
					} else {
						throw new ArgumentOutOfRangeException("index out of range for PPLoginPages - " + iLoginPageIndex);
					}

					//increment index for the next login page
					ppUserId = iLoginPageIndex;
					iLoginPageIndex ++;
					// The index wraps to 0 after the last page.
					if (iLoginPageIndex >= testCategories.PPLoginPages.Count) {
						iLoginPageIndex = 0;
					}
				}
			} else {
				if (ppUserId < testCategories.PPLoginPages.Count) {
					s = (string) testCategories.PPLoginPages[ppUserId];
				} else {
					throw new ArgumentOutOfRangeException("index out of range for PPLoginPages - " + iLoginPageIndex);
				}
			}

			return s;
		}

		public static void ResetPassportLogin() {
			//So we can reuse these passport user ids
			lock(PPOccupiedList.SyncRoot) {
				PPOccupiedList.Clear();
			}
		}

		/// <summary>
		/// Gives the caller a login page that no other caller holds. The caller's previous id is
		/// released first so that it can be handed out again.
		/// </summary>
		public static string GetPassportLoginPath(TestCategories testCategories, ref int ppUserId) {
			int pageCount = testCategories.PPLoginPages.Count;
			string s;
			int index;
			int draws;

			if (pageCount == 0) {
				return null;
			}

			lock(PPOccupiedList.SyncRoot) {
				//remove the occupied user id.  Ready to reuse it.
				if (ppUserId >= 0 && PPOccupiedList.Contains(ppUserId)) {
					PPOccupiedList.Remove(ppUserId);
				}
				// With every page held by another caller the search below would never end.
				for (index = 0; index < pageCount && PPOccupiedList.Contains(index); index ++) {}
				if (index == pageCount) {
					throw new ApplicationException(string.Format("All {0} PPLoginPages are occupied", pageCount));
				}

				// In sequential mode the search starts just after the caller's previous id and
				// wraps at pageCount.
				index = ppUserId;
				draws = 0;
				do {
					if (testCategories.ppUserIDRandom) {
						index = RandomUtils.GenerateInteger(0, pageCount);
						// After more than 100 random draws in one call, the random source is
						// reseeded from the clock.
						if (draws ++ > 100) {
							RandomUtils.ResetRandomObj(new Random((int) (System.DateTime.Now.Ticks)));
						}
					} else {
						index ++;
						if (index >= pageCount) {
							index = 0;
						}
					}
				} while (PPOccupiedList.Contains(index) || index >= pageCount);

				ppUserId = index;
				s = (string) testCategories.PPLoginPages[index];

				//Mark the passport user id occupied.  Don't want to reauth it for one more
				//iteration
				PPOccupiedList.Add(index);
			}

			return s;
		}

		public static TestPath GetCategory(TestCategories categories) {
			TestPath retPath;
			int randNumber;		//[0, maxPercentage]

			//Find out if this thread already have test category settings
			if (categories.threadRelatedToCategory) {
				lock(categories.m_GarraBexThreadNames.SyncRoot) {
					if (categories.m_GarraBexThreadNames.Contains(Thread.CurrentThread.Name)) {
						return (TestPath) categories.m_GarraBexThreadNames[Thread.CurrentThread.Name];
					}
				}
			}

			retPath = null;
			randNumber = RandomUtils.GenerateInteger(0, categories.maxPercentage);

			foreach(TestPath category in categories.categoryList){
				//check if this thread already have a test category config
				if (categories.threadRelatedToCategory) {
					lock(categories.m_GarraBexThreadNames.SyncRoot) {
						if (categories.m_GarraBexThreadNames.Contains(Thread.CurrentThread.Name)) {
							return (TestPath) categories.m_GarraBexThreadNames[Thread.CurrentThread.Name];
						}

						//So basically we let all the thread allocated to one test category run first
						//before we move to the next test category.
						if(category.threadsLeft > 0) {
							categories.m_GarraBexThreadNames.Add(Thread.CurrentThread.Name, category);
							category.threadsLeft --;
							return category;
						}
					}
					continue;
				}

				// Thresholds descend, so the loop keeps the last category whose threshold is still
				// >= the draw. Example with 100, 50 and 20: a draw of 40 selects the second
				// category.
				if(category.percentage < randNumber){
					break;		
				}
				retPath = category;				
			}

			// This is reached when no category matched or every affinity slot is used up.
			if(retPath == null){
				throw new ArgumentException("GetCategory returned null.");
			}

			return retPath;
		}

		public static string GetPathURL(int index, ArrayList categories){
			int count=0;
			string val=null;
			foreach(TestPath tPath in categories){
				foreach(SinglePath sPath in tPath.pathList){
					if(index == count++){
						val = sPath.url;	
						return val.Trim();
					}
				}
			}
			return val;
		}
	}
    
    /// <summary>
	/// the ProgrammingByContract class simulates MC++ code contracts
	/// </summary>

	/// <example>
	/// Code Sample:
	///	 ProgrammingByContract.Arguments.RangeCheck("SomeMethod", (bResult >= 0 && bResult <= max));	
	///	    
	///
	/// </example>

	public sealed class ProgrammingByContract
        {
            private ProgrammingByContract()
		{}
		
		public sealed class Arguments
		{
			/// <summary>
			/// check that a string isn't null/empty
			/// </summary>
			/// <param name="funcName">name of the method being checked</param>
			/// <param name="str">string object</param>
			/// <returns>no return value.  Throws an exception if check is invalid.</returns>
			public static void CheckStringEmpty(string funcName, string str)
			{
				if (str == null || str.Length < 1)
	throw new ArgumentException(string.Format("Null or emptry string in function {0}", funcName));
			}

			/// <summary>
			/// check that a object reference is not null
			/// </summary>
			/// <param name="funcName">name of the method being checked</param>
			/// <param name="o">object reference</param>
			/// <returns>no return value.  Throws an exception if check is invalid.</returns>
			public static void CheckObjectNull(string funcName, object o)
			{
				if (o == null)
	throw new ArgumentException(string.Format("Null object passed in function {0}", funcName));
			}
		
			/// <summary>
			/// check that an integer is within acceptable range
			/// </summary>
			/// <param name="funcName">name of the method being checked</param>
			/// <returns>no return value.  Throws an exception if check is invalid.</returns>
			public static void RangeCheck(string funcName, bool withinRange)
			{

				if (!withinRange)
		throw new ArgumentOutOfRangeException(string.Format("Parameter out of range passed in {0}", funcName));
			}
		}
        }


	#region Percentile code

	#region Percentile helper class

	/// <summary>
	/// Sorts PerfData in ascending order by rps or by latency, depending on the flag.
	/// </summary>
	public class DataCompare: IComparer {
		public int Compare(object x, object y) { 
			PerfData data1 = (PerfData) x;
			PerfData data2 = (PerfData) y;

			if(bRPS){
				return data1.rps.CompareTo(data2.rps);
			}else{
				return data1.latency.CompareTo(data2.latency);
			}
		}

		public DataCompare(bool bRPS){
			this.bRPS = bRPS;
		}

		private bool bRPS;
	}

	public class PercentileResults{
		public string m_strName;
		public float m_flMin;
		public float m_flMax;
		public int m_iCount;

		public ArrayList m_percentileArray=new ArrayList();
	}

	public class PercentileResult{
		public int m_iPercentile;
		public float m_flResult;
	}

	public class NameCompare:IComparer{
		public int Compare(object x, object y) { 
			PercentileResults data1 = (PercentileResults) x;
			PercentileResults data2 = (PercentileResults) y;

			return string.Compare(data1.m_strName, data2.m_strName);
		}
	}
	#endregion

	/// <summary>
	/// Class to calculate the percentile for a given perfomance data.
	/// </summary>
	public class Percentile{  
		//No constructor.  All static methods
		Percentile() {
		}

		/// <summary>
		/// Public routine that return the percentile breakdown for each methods
		/// </summary>
		/// <param name="percentileDataList">List of PerfData to go thru a percentile</param>
		/// <param name="percentiles">Percentiles that should be obtained.  For example:{85, 95, 98}</param>
		/// <param name="percentileResultsList">Return a list of PercentileResults objects</param>
		/// <param name="bRPS">If true, then the routine would calculate percentiles for RPS; otherwise
		/// it would calculate the percentiles for latency.
		/// </param>
		public static void GetPercentileBreakdown(ArrayList percentileDataList, ArrayList percentiles, ArrayList percentileResultsList, bool bRPS)
		{
			// Duplicates are removed, and a negative percentile throws before any data is
			// examined.
			ArrayList newPercentiles = CheckPercentiles(percentiles);

			if (newPercentiles == null 
				|| newPercentiles.Count < 1
				|| percentileDataList == null
				|| percentileDataList.Count < 1) {
				return;
			}

			if (percentileResultsList == null) {
				percentileResultsList = new ArrayList();
			}

			//Get results sort by name of the methods and by the order of percentiles
			GetBreakdown(percentileDataList, newPercentiles, percentileResultsList, bRPS);
		}

		/// <summary>
		/// Calculate percentiles for all the perf data (not sort by methods)
		/// </summary>
		/// <param name="perfDataList">List of PerfData to go thru a percentile</param>
		/// <param name="percentiles">Percentiles that should be obtained.  For example:{85, 95, 98}</param>
		/// <param name="percentileResultsList">Return a list of PercentileResults objects</param>
		/// <param name="bRPS">If true, calculate percentiles for RPS; otherwise for latency</param>
		public static void GetPercentileAllRequests(ArrayList perfDataList,  ArrayList percentiles, ArrayList percentileResultsList, bool bRPS)
		{
			ArrayList newPercentiles = CheckPercentiles(percentiles);
			
			if (newPercentiles == null 
				|| newPercentiles.Count < 1
				|| perfDataList == null
				|| perfDataList.Count < 1) {
				return;
			}

			//Calculate percentiles.
			if (percentileResultsList == null) {
				percentileResultsList = new ArrayList();
			}
			GetOnePercentile(perfDataList, newPercentiles, percentileResultsList, "All Requests (latency in ms)", bRPS);
		}

		#region Private routines

		/// <summary>
		/// Format the percentile results
		/// </summary>
		/// <param name="resultList">The results from GetPercentileAllRequests or GetPercentileBreakdown</param>
        /// <param name="bRPS">The flag we use to calculate percentiles</param>
        public static string ConstructPercentileResults(ArrayList resultList, bool bRPS){
			//Format printed output
			System.Text.StringBuilder s = new System.Text.StringBuilder();
			int i = 0;
			PercentileResults percentileResult = (PercentileResults) resultList[i];

			s.Append("Percentiles");
			foreach(PercentileResult pct in percentileResult.m_percentileArray) {
				s.Append("\t" + pct.m_iPercentile + "th");
			}
			s.Append("\tmin\tmax\tcount\r\n");

			//In the percentile method we put the all requests at the first spot of the arraylist, so
			//we display it seperately because we don't want to sort the final
			//results.  The final results should be sorted by method name.
			if (bRPS) {
				s.Append("RPS\t\t");
				foreach(PercentileResult pct in percentileResult.m_percentileArray) {
					s.Append(pct.m_flResult + "\t");
				}
				s.Append(percentileResult.m_flMin + "\t" + percentileResult.m_flMax + "\t" + percentileResult.m_iCount + "\r\n");

				//The rest of the results needs to be sorted and print out properly.  That's what we do the next lines.
				if (resultList.Count > 2) {
					resultList.Sort(2, resultList.Count-2, new NameCompare());
				}
			} else {
				// In latency mode only entry 0 is kept in place, and the rest are sorted by name.
				if (resultList.Count > 1) {
					resultList.Sort(1, resultList.Count-1, new NameCompare());
				}
			}

			int start = bRPS ? 1 : 0;
			for(i = start; i < resultList.Count; i ++) {
				percentileResult = (PercentileResults) resultList[i];
				
				s.Append(percentileResult.m_strName + "\t");

				foreach(PercentileResult pct in percentileResult.m_percentileArray) {
					// Method rows are truncated to whole numbers.
					s.Append((int)pct.m_flResult + "\t");
				}

				s.Append((int)percentileResult.m_flMin + "\t" + (int)percentileResult.m_flMax + "\t" + percentileResult.m_iCount + "\r\n");
			}

			return s.ToString();
		}
		
		

		/// <summary>
		/// Calculate the percentiles and combine the results into a PercentileResults object, which is added
		/// to the percentileResultsList.
		/// </summary>
		/// <param name="percentileDataList">Performance data to go through percentiles</param>
		/// <param name="percentiles">Percentiles that the user wanted</param>
		/// <param name="percentileResultsList">Return list of PercentileResults objects</param>
		/// <param name="strName">Name to be added to the PercentileResults object</param>
		private static void GetOnePercentile(ArrayList percentileDataList, ArrayList percentiles, ArrayList percentileResultsList, string strName, bool bRPS){
			//Sort the list if we haven't done so
			percentileDataList.Sort(0, percentileDataList.Count, new DataCompare(bRPS));
			
			PercentileResults percentilesResult = new PercentileResults();
			percentilesResult.m_strName = strName;

			foreach(int pct in percentiles){
				PercentileResult percentileResult = new PercentileResult();
				percentileResult.m_iPercentile = pct;

				if (bRPS) { 
					percentileResult.m_flResult = RunConditions.GetRPS((PerfData) GetPercentile(pct, percentileDataList));
				} else {
					percentileResult.m_flResult = ((PerfData)GetPercentile(pct, percentileDataList)).latency;
				}

				percentilesResult.m_percentileArray.Add(percentileResult);
			}

			if (bRPS) {
				percentilesResult.m_flMax = RunConditions.GetRPS((PerfData) percentileDataList[percentileDataList.Count-1]) ;
				percentilesResult.m_flMin = RunConditions.GetRPS((PerfData) percentileDataList[0]);
			} else {
				percentilesResult.m_flMax = ((PerfData) percentileDataList[percentileDataList.Count-1]).latency;
				percentilesResult.m_flMin = ((PerfData) percentileDataList[0]).latency;
			}

			percentilesResult.m_iCount = percentileDataList.Count;

			percentileResultsList.Add(percentilesResult);
		}

		/// <summary>
		/// Calculate a breakdown for the method call of the run.  This routine puts all the performance 
		/// data into a Hashtable.  The key is the method name.  Then it calls GetOnePercentile to 
		/// calculate the percentiles for each method.
		/// </summary>
		/// <param name="list">Performance data returned from the server</param>
		/// <param name="percentiles">Percentiles that the user wanted</param>
		/// <param name="resultList">Return all the results in this ArrayList.  It is the PercentileResults 
		/// objects retured from the the GetOnePercentile method.</param>
		private static void GetBreakdown(ArrayList list, ArrayList percentiles, ArrayList resultList, bool bRPS){

			//Create Hashtable
			Hashtable htList = new Hashtable();

			foreach(PerfData data in list){
				if(htList.ContainsKey(data.methodName)){
					((ArrayList) htList[data.methodName]).Add(data);
				} else {
					ArrayList arrayListTemp = new ArrayList();
					arrayListTemp.Add(data);

					htList.Add(data.methodName, arrayListTemp);
				}
			}
            
            //Now go through each and calculate percentiles
			if(htList.Count > 0){
				// Hashtable key order is not defined, so output ordering is left to
				// ConstructPercentileResults.
				foreach(string str in htList.Keys){
					GetOnePercentile((ArrayList) htList[str], percentiles, resultList, str, bRPS);
				}
			}

			htList.Clear();
			htList = null;
		}

		/// <summary>
		/// Keeps the first occurrence of each value, in input order. Values above 100 pass this
		/// check but are rejected by GetPercentile.
		/// </summary>
		private static ArrayList CheckPercentiles(ArrayList percentiles) {
			ArrayList newPercentiles = new ArrayList();

			//Check percentiles argument
			foreach(int pct in percentiles) {
				if (!newPercentiles.Contains(pct)) {
					if (pct >= 0) {
						newPercentiles.Add(pct);
					} else {
						throw new InvalidOperationException("Invalid input - Percentile can not be negative : " + pct);
					}
				}
			}

			return newPercentiles;
		}

		/// <summary>
		/// Get the data of a certain percentile from a performance data list.  The list need to be
		/// sorted first.
		/// </summary>
		/// <param name="pct">Percentile.  Must be between 0 and 100.</param>
		/// <param name="list">Performance data list</param>
		/// <returns>Return a performance data according to the percentile of the total performance data list.</returns>
		private static object GetPercentile(int pct, ArrayList list){
			if (pct < 0 || pct > 100) {
				throw new ArgumentException("Percentile should be between 1 and 100 : now it is " + pct);
			}

			// Nearest-rank index. Example: 20 items at the 95th percentile give (95*20)/100 + 0.5
			// = 19.5, which becomes 19, so the index is 18. The 100th percentile is always the
			// last item, and small percentiles are clamped to the first.
			int index = (int) (((float) pct * (float) list.Count)/100D + 0.5D) - 1;
			if (index < 0) {
				index = 0;
			}

			return list[index];
		}


		#endregion
	}

	#endregion

	public class Language {
		public static Language.Lang[] Lcids = new Language.Lang[] {
			new Language.Lang("Chinese (China)", 2052),
			new Language.Lang("Chinese (Taiwan)", 1028),
			new Language.Lang("Czech", 1029),
			new Language.Lang("English (UK)", 2057),
			new Language.Lang("English (US)", 1033),
			new Language.Lang("French (France)", 1036),
			new Language.Lang("German", 1031),
			new Language.Lang("Greek", 1032),
			new Language.Lang("Japanese", 1041),
			new Language.Lang("Korean", 1042),
			new Language.Lang("Russian", 1049),
			new Language.Lang("Swedish", 1053),
			new Language.Lang("Dutch", 1043),
			new Language.Lang("French (Canada)", 3084),
			new Language.Lang("Italian", 1040),
			new Language.Lang("Portuguese (Brazil)", 1046),
			new Language.Lang("Spanish (Latin America)", 58378),
			new Language.Lang("Spanish (Spain)", 1034),
			new Language.Lang("Thai", 1054),
			new Language.Lang("Norwegian", 1044),
			new Language.Lang("Danish", 1030),
			new Language.Lang("English (Australia)", 3081),
			new Language.Lang("French (Belgium)", 2060),
			new Language.Lang("Portuguese (Portugal)", 2070),
			new Language.Lang("Turkish", 1055)
		};

		public struct Lang {
			public string country;
			public int lcid;

			public Lang(string country, int lcid) {
				this.country = country;
				this.lcid = lcid;
			}
		}
	}
}
