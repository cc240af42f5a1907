using System;
using System.Runtime.CompilerServices;
using System.Net;
using System.Threading;

namespace RentaTo
{
    public delegate void ServerResultEventHandler(object sender, ServerResultBase results);
    public abstract class WebRequestBase : IDisposable
    {
        /// <summary>
        /// Per-thread request state. requestData accumulates response text across reads, so callers
        /// clear it between requests.
        /// </summary>
        private class RequestState
        {
            // This class stores the State of the request.
            private const int BUFFER_SIZE = 1024;
            public System.Text.StringBuilder requestData;
            public byte[] bufferRead;
            public HttpWebRequest request;
            public HttpWebResponse response;
            public System.IO.Stream responseStream;
            public E_ViewState requireViewState = E_ViewState.No_Actions;
            public System.Collections.ArrayList m_HiddenDataArrayList = new System.Collections.ArrayList();

            public RequestState()
            {
                requestData = new System.Text.StringBuilder("");
                request = null;
                responseStream = null;
            }
            /// <summary>
            /// Decodes each chunk as ASCII and appends to str. The buffer is allocated once and
            /// reused.
            /// </summary>
            public void StreamToString(System.IO.Stream stream, ref System.Text.StringBuilder str)
            {
                if (bufferRead == null)
                    bufferRead = new byte[BUFFER_SIZE];

                while (stream != null)
                {
                    int read = stream.Read(bufferRead, 0, BUFFER_SIZE);
                    if (read <= 0)
                        break;
                    str.Append(System.Text.Encoding.ASCII.GetString(bufferRead, 0, read));
                }
            }
        }
        private enum E_ViewState
        {
            Get_ViewState = 0,
            Update_ViewState = 1,
            No_Actions = 2
        };

        private const int BUFFER_SIZE = 1024;

        protected int m_iPPUserId = -1;
        private string LocalDnsName
        {

            get
            {
                // Resolved on every call; LogError prefixes each error with this host name.
                System.Net.IPHostEntry hostInfo = Dns.GetHostByName("localhost");
                return hostInfo.HostName;
            }
        }
        public event ServerResultEventHandler m_ServerResultEventHandler;

        #region Constructors
        /// <summary>
        /// With a null form, categories and run conditions stay unset here, and results go through
        /// m_ServerResultEventHandler instead.
        /// </summary>
        public WebRequestBase(UIFramework form, int numIterations)
        {
            m_form = form;
            m_iNumIterations = numIterations;
            if (m_form != null)
            {
                m_TestCategories = PathConfig.m_TestCategories;
                m_RunConditions = m_form.RunConditions;
            }
        }
        ~WebRequestBase()
        {
            Dispose(false);
        }
        /// <summary>
        /// The lock and flag make a second Dispose a no-op. The finalizer calls Dispose(false)
        /// directly.
        /// </summary>
        public void Dispose()
        {
            lock (this)
            {
                if (m_bDisposed)
                    return;
                m_bDisposed = true;
                Dispose(true);
                GC.SuppressFinalize(this);
            }
        }
        protected virtual void Dispose(bool disposing)
        {

        }
        #endregion Constructors

        private bool m_bDisposed = false;
        protected UIFramework m_form = null;
        protected int m_iNumIterations;
        protected string m_strConnectionGroupName;
        #region Helper Functions

        /// <summary>
        /// No form is attached, so IsAborted is always false and a duration run ends only when the
        /// thread stops.
        /// </summary>
        public WebRequestBase(TestCategories testCategories, RunConditions runConditions)
        {
            m_TestCategories = testCategories;
            m_RunConditions = runConditions;
        }

        private void ErrorIfDisposed()
        {
            if (m_bDisposed)
                throw new System.ObjectDisposedException(this.GetType().Name);
        }

        #endregion Helper Functions

        #region Public Interfaces
        /// <summary>
        /// The thread name becomes the connection group, so each thread keeps its own connection
        /// pool.
        /// </summary>
        protected virtual System.Net.CookieContainer ProcessPassportUserLogin()
        {
            m_strConnectionGroupName = Thread.CurrentThread.Name;
            CookieContainer cookies = new CookieContainer();

            if ((m_TestCategories.PPLoginPages == null) || (m_TestCategories.PPLoginPages.Count == 0))
                return cookies;
            // Advances m_iPPUserId by ref; the logged id is that offset plus ppUserIDStart.
            string fullPath = PathConfig.GetPassportLoginPath(m_TestCategories, ref m_iPPUserId);
            LogMessage(String.Format("{0}\tloading passport userid\t{1}", Thread.CurrentThread.Name,
                    m_iPPUserId + PathConfig.m_TestCategories.ppUserIDStart));

            RequestState myLoginState = new RequestState();
            try
            {
                HttpWebRequest loginRequest = (HttpWebRequest)WebRequest.Create(new Uri(fullPath));
                SetRequestProperty(null, loginRequest, cookies, m_strConnectionGroupName);
                myLoginState.request = loginRequest;
                myLoginState.response = (HttpWebResponse)loginRequest.GetResponse();
                // Query of the final response URI after redirects; SendWebRequest appends it to
                // every later URL.
                _qsPassportLogin = (myLoginState.response).ResponseUri.Query;
                // On failure this stays the empty container made above, so the thread carries on
                // without login cookies.
                cookies = loginRequest.CookieContainer;
            }
            catch (WebException webExcp)
            {
                LogError(Thread.CurrentThread.Name + " - " + fullPath + "- WebException - " + webExcp.Message);
            }
            catch (Exception e)
            {
                LogError(Thread.CurrentThread.Name + " - " + fullPath + " - Exception - " + e.Message);
            }
            finally
            {
                if (myLoginState.responseStream != null)
                {
                    myLoginState.responseStream.Close();
                    myLoginState.responseStream = null;
                }
                if (myLoginState.response != null)
                {
                    myLoginState.response.Close();
                    myLoginState.response = null;
                }

                myLoginState.request = null;
            }

            return cookies;
        }

        protected virtual string GetPostData(string type)
        {
            return null;
        }
        protected virtual void ProcessResourceFile(SinglePath path)
        {

        }
        /// <summary>
        /// HttpVersion containing "1.0" selects 1.0; any other value selects 1.1. Only User-Agent
        /// is URL-decoded.
        /// </summary>
        protected virtual void SetWebRequestProperty(SinglePath path, HttpWebRequest request)
        {
            if (path == null)
                return;
            if (path.webRequestProperty == null)
                return;
            foreach (PostDataType postData in path.webRequestProperty)
            {
                switch (postData.name)
                {
                    case "HttpVersion":
                        if (postData.data.IndexOf("1.0") >= 0)
                            request.ProtocolVersion = HttpVersion.Version10;
                        else
                            request.ProtocolVersion = HttpVersion.Version11;
                        break;
                    case "User-Agent":
                        request.UserAgent = System.Web.HttpUtility.UrlDecode(postData.data);
                        break;
                    case "Referer":
                        request.Referer = postData.data;
                        break;
                    case "Accept":
                        request.Accept = postData.data;
                        break;
                    default:
                        // Headers.Add throws for headers HttpWebRequest exposes as properties. The
                        // caller logs the exception and the request is not sent.
                        request.Headers.Add(postData.name, postData.data);
                        break;

                }
            }
        }
        protected virtual void CheckContent(string stringContent)
        {

        }
        protected virtual void ModifyTestPath(ref string url, SinglePath path)
        {

        }
        /// <summary>
        /// A thread abort returns without the completion event. Any other exception is logged and
        /// completion is still raised.
        /// </summary>
        public void MainProcess()
        {
            try
            {
                Process();
            }
            catch (ThreadAbortException )
            {
                return;
            }
            catch (Exception e)
            {
                LogError(e.ToString());
            }
            if (m_ServerResultEventHandler != null)
                m_ServerResultEventHandler.BeginInvoke(this, new ServerThreadComplete(), null, null);
        }
        public virtual void Process()
        {
            if (m_TestCategories.categoryList.Count == 0)
            {
                return;
            }
            bool bPassportLogin = false;
            if ((m_TestCategories.PPLoginPages != null) && (m_TestCategories.PPLoginPages.Count > 0))
                bPassportLogin = true;
            if (bPassportLogin)
            {
                // A shortage of login users is only logged; the run still starts.
                if ((m_TestCategories.ppUserIDEnd - m_TestCategories.ppUserIDStart + 1) < m_RunConditions.m_iThreads)
                {
                    LogError(
                        String.Format("Number of passport login users {0} is fewer than threads {1}",
                        (m_TestCategories.ppUserIDEnd - m_TestCategories.ppUserIDStart + 1), m_RunConditions.m_iThreads));
                }
            }
            #region Passport login
            uint initPPLoginTime = 0;
            if (bPassportLogin)
                initPPLoginTime = HighPrecisionTimer.GetTime();
            #endregion Passport login

            // -1 marks the first pass, which forces a login before any request; it then becomes 0.
            m_idx = -1;
            do
            {
                if (bPassportLogin)
                {
                    // Logins repeat once PPUser_TimeOut milliseconds pass since the last one.
                    if ((m_idx == -1) || ((HighPrecisionTimer.GetTime() - initPPLoginTime) >= PPUser_TimeOut))
                    {
                        m_cookies = ProcessPassportUserLogin();
                        // An override may return null; the thread then stops.
                        if (m_cookies == null)
                        {
                            LogError("Cookies returned NULL after Process Passport Login.");
                            return;
                        }
                        initPPLoginTime = HighPrecisionTimer.GetTime();
                    }
                }
                if (m_idx < 0)
                    m_idx++;

                // loop through the whole bunch of categories in all the client level iteration
                if (!m_RunConditions.m_bRunDuration)
                {
                    foreach (TestPath thisCategory in m_TestCategories.categoryList)
                    {
                        RunSingleCategory(thisCategory);
                        if (IsAborted())
                            return;
                    }
                }
                else
                {
                    TestPath category = PathConfig.GetCategory(m_TestCategories);
                    RunSingleCategory(category);
                    if (IsAborted())
                        return;
                }
                // In duration mode m_idx never advances, so the loop runs until IsAborted or a
                // thread abort.
                if (!m_RunConditions.m_bRunDuration)
                    m_idx++;
            } while ((m_idx < m_RunConditions.m_iIterations) || (m_RunConditions.m_bRunDuration));
        }

        #endregion Public Interfaces


        #region Request helper functions

        /// <summary>
        /// Configured in minutes. For example, 5 gives 5 * 60 * 1000 = 300000 ms.
        /// </summary>
        private uint PPUser_TimeOut = (uint)(ConfigManage.GetIntValue("NewPassportUserInMinute") * 60 * 1000);
        protected TestCategories m_TestCategories;
        protected RunConditions m_RunConditions;
        private int m_idx;
        private TimingUtils m_timingUtils = new TimingUtils();
        private System.Net.CookieContainer m_cookies = new System.Net.CookieContainer();
        private RequestState m_requestState = new RequestState();


        private string _qsPassportLogin = null;


        /// <summary>
        /// The lists are new, so changes to them leave the configured path untouched, but their
        /// items are shared.
        /// </summary>
        private SinglePath CopyPath(SinglePath singlePath)
        {
            SinglePath newPath = new SinglePath();

            newPath.comment = singlePath.comment;
            newPath.url = singlePath.url;

            CopyArrayList(singlePath.cookies, newPath.cookies);
            CopyArrayList(singlePath.hiddenInputData, newPath.hiddenInputData);
            CopyArrayList(singlePath.postData, newPath.postData);
            CopyArrayList(singlePath.queryString, newPath.queryString);
            CopyArrayList(singlePath.webRequestProperty, newPath.webRequestProperty);
            CopyArrayList(singlePath.resourceFileList, newPath.resourceFileList);

            return newPath;
        }

        private void CopyArrayList(System.Collections.ArrayList list1, System.Collections.ArrayList list2)
        {
            foreach (Object post in list1)
                list2.Add(post);
        }

        private CookieContainer SendWebRequest(SinglePath singlePath, CookieContainer cookies, RequestState myRequestState,
            int outLoop, int inLoop, string connectionGroup)
        {
            SinglePath path = CopyPath(singlePath);
            string fullPath = path.url;


            HttpWebRequest myHttpWebRequest = null;

            try
            {
                myRequestState.request = myHttpWebRequest;

                fullPath = fullPath.Trim();
                ModifyTestPath(ref fullPath, path);
                string queryString = AddQueryString(path);
                if ((queryString != null) && (queryString.Length > 0))
                {
                    if (fullPath.IndexOf("?") == -1)
                        fullPath = fullPath + "?" + queryString;
                    else
                        fullPath = fullPath + "&" + queryString;
                }
                // Query holds "?" plus the text, so "" or "?" alone is skipped. A URL already
                // containing "?" gets "&" instead.
                if (_qsPassportLogin != null && _qsPassportLogin.Length > 1)
                {
                    if (fullPath.IndexOf("?") != -1)
                        fullPath += _qsPassportLogin.Replace("?","&");
                    else
                        fullPath += _qsPassportLogin;
                }
                myHttpWebRequest = (HttpWebRequest)WebRequest.Create(new Uri(fullPath));
                SetRequestProperty(path, myHttpWebRequest, cookies, connectionGroup);
                // The hidden-field fetch keeps the connection alive for the follow-up post.
                if (myRequestState.requireViewState == E_ViewState.Get_ViewState)
                    myHttpWebRequest.KeepAlive = true;
                myRequestState.request = myHttpWebRequest;

                // Replaces the shared container for this request, so only this path's cookies are
                // sent and this container is returned.
                if (path.cookies.Count > 0)
                    AddCookies(fullPath, myRequestState, path);

                if ((path.postData.Count > 0) || (myRequestState.m_HiddenDataArrayList.Count > 0))
                {
                    // Post data is held back on the hidden-field fetch and sent with the follow-up
                    // request.
                    if ((myRequestState.requireViewState == E_ViewState.Update_ViewState) ||
                        (myRequestState.requireViewState == E_ViewState.No_Actions))
                        AddPostData(myRequestState, path);
                }
                uint latency = 0;
                // Times GetResponse only; reading the body is excluded from latency.
                m_timingUtils.Start();
                myRequestState.response = (HttpWebResponse)myHttpWebRequest.GetResponse();
                latency = m_timingUtils.Stop();
                myRequestState.responseStream = myRequestState.response.GetResponseStream();
                string strContent = null;
                // requestData is filled only here, so the logged data length is 0 when the body is
                // not read.
                if (m_RunConditions.m_bIsDataLen || myRequestState.requireViewState == E_ViewState.Get_ViewState)
                    strContent = ProcessResponseStream(myRequestState, path);

                string methodName = null;
                if (myRequestState.requireViewState == E_ViewState.Get_ViewState)
                    methodName = path.comment + "_Load";
                else
                    methodName = path.comment;

                LogRequests(Thread.CurrentThread.Name, latency,
                    myRequestState.requestData.Length, methodName);
                if ((strContent != null) && m_RunConditions.m_bIsDataLen)
                {
                    LogMessage(string.Format("Response Text from {0} --\n{1}", methodName, strContent));
                }

                // Returns the container this request used; on any exception the cookies passed in
                // are returned unchanged.
                cookies = myHttpWebRequest.CookieContainer;
                UpdateRequests();
            }
            catch (WebException webExcp)
            {
                string responseString = ProcessWebException(webExcp);
                LogError(Thread.CurrentThread.Name + " - " + fullPath + " - " + responseString + System.Environment.NewLine);
            }
            catch (ThreadAbortException )
            {
                return cookies;
            }
            catch (Exception e)
            {
                LogError(Thread.CurrentThread.Name + " - " + fullPath + " -- Exception - " + e.ToString());
            }
            finally
            {
                if (myRequestState.responseStream != null)
                {
                    myRequestState.responseStream.Close();
                    myRequestState.responseStream = null;
                }
                if (myRequestState.response != null)
                {
                    myRequestState.response.Close();
                    myRequestState.response = null;
                }

                myRequestState.request = null;
            }

            return cookies;
        }

        private string ProcessWebException(WebException ex)
        {
            string taskMessage = "";
            try
            {
                // For protocol errors the error page body is reported. A comment found in it of
                // more than one character replaces the full body. Other statuses, or a failed
                // read, give ex.ToString().
                if (ex.Status == WebExceptionStatus.ProtocolError)
                {
                    HttpWebResponse errorResponse = ex.Response as HttpWebResponse;
                    if (errorResponse != null)
                    {
                        RequestState newState = new RequestState();
                        newState.responseStream = errorResponse.GetResponseStream();
                        newState.StreamToString(newState.responseStream, ref newState.requestData);
                        taskMessage = newState.requestData.ToString();
                        string msg = CommonUtils.GetSubString(taskMessage, "<!--", "-->");
                        if ((msg != null) && msg.Length > 1)
                            taskMessage = msg;
                    }
                }
                else
                {
                    taskMessage = ex.ToString();
                }
            }
            catch
            {
                taskMessage = ex.ToString();
            }
            finally
            {
                // Closing the error response gives its connection back to the group.
                if (ex.Response != null)
                    ex.Response.Close();
            }
            return taskMessage;
        }
        private void SetRequestProperty(SinglePath path, HttpWebRequest request, System.Net.CookieContainer cookies,
            string connectionGroup)
        {
            request.CookieContainer = cookies;

            if ((connectionGroup != null) && (connectionGroup.Length > 0))
                request.ConnectionGroupName = connectionGroup;

            SetWebRequestProperty(path, request);
        }
        private string ProcessResponseStream(RequestState requestState, SinglePath path)
        {
            requestState.StreamToString(requestState.responseStream, ref requestState.requestData);

            string strContent = null;
            // A body of zero or one character yields null and skips hidden-field capture and
            // CheckContent.
            if (requestState.requestData.Length > 1)
            {
                strContent = requestState.requestData.ToString();
                if (requestState.requireViewState == E_ViewState.Get_ViewState)
                {
                    // A hidden field with data uses it as a second marker, searched after the
                    // name, before reading the quoted value.
                    foreach (PostDataType data in path.hiddenInputData)
                    {
                        PostDataType item = new PostDataType();
                        item.name = data.name;
                        if ((data.data != null) && (data.data.Length > 0))
                        {
                            item.data = GetNextState(strContent, data.name, data.data);
                        }
                        else
                        {
                            item.data = GetViewState(strContent, data.name);
                        }
                        requestState.m_HiddenDataArrayList.Add(item);
                    }
                }
                CheckContent(strContent);
            }
            return strContent;
        }
        /// <summary>
        /// Returns the first quoted text after query2, which is searched after query1.
        /// </summary>
        private string GetNextState(string content, string query1, string query2)
        {
            int startIndex = content.IndexOf(query1);
            int startIndex2 = (startIndex < 0) ? -1 : content.IndexOf(query2, startIndex + query1.Length + 1);

            // A missing name or marker leaves index1 at -1, which gives the error below.
            int index1 = (startIndex2 < 0) ? -1 : content.IndexOf("\"", startIndex2 + query2.Length);
            int index2 = content.IndexOf("\"", index1 + 1);

            if ((index1 < 0) || (index2 < 0))
                throw new InvalidOperationException(String.Format("Could not find {0} in the response body", query1));

            string str = content.Substring(index1 + 1, index2 - index1 - 1);

            return str;
        }
        private string GetViewState(string content, string query)
        {
            // The +1 skips the quote closing the name. For id="__VIEWSTATE" value="abc", the
            // search starts after __VIEWSTATE" and returns abc. A missing name gives the error below.
            int startIndex = content.IndexOf(query);
            int index1 = (startIndex < 0) ? -1 : content.IndexOf("\"", startIndex + query.Length + 1);
            int index2 = content.IndexOf("\"", index1 + 1);

            if ((index1 < 0) || (index2 < 0))
                throw new InvalidOperationException(String.Format("Could not find {0} in the response body", query));

            string str = content.Substring(index1 + 1, index2 - index1 - 1);

            return str;
        }
        private void AddCookies(string currentPath, RequestState requestState, SinglePath path)
        {
            requestState.request.CookieContainer = new System.Net.CookieContainer();
            foreach (PostDataType data in path.cookies)
            {
                string str = null;
                if (data.needData == E_DataType.RawData)
                {
                    str = data.data;
                }
                else if (data.needData == E_DataType.ExternalData)
                {
                    str = GetPostData(data.data);
                }


                // A cookie with no value is skipped, unlike post and query fields, which are sent
                // as "name=".
                if (str != null)
                {
                    requestState.request.CookieContainer.Add(new System.Uri(currentPath), new Cookie(data.name, str));
                }
            }
        }
        private string AddPostData(RequestState requestState, SinglePath path)
        {
            // Append post data content
            string allPostString = null;

            // Hidden fields captured by the previous fetch go first, followed by the path's own
            // post data.
            foreach (PostDataType data in requestState.m_HiddenDataArrayList)
            {
                allPostString = allPostString + System.Web.HttpUtility.UrlEncode(data.name) + "="
                    + System.Web.HttpUtility.UrlEncode(data.data) + "&";
            }

            foreach (PostDataType data in path.postData)
            {
                string str = null;
                if (data.needData == E_DataType.RawData)
                {
                    str = data.data;
                }
                else if (data.needData == E_DataType.ExternalData)
                {
                    str = GetPostData(data.data);
                }
                // UrlEncode(null) returns null, so a missing value sends "name=" with an empty
                // value.
                allPostString = allPostString + System.Web.HttpUtility.UrlEncode(data.name) + "="
                    + System.Web.HttpUtility.UrlEncode(str) + "&";
            }
            if (allPostString != null)
            {
                // Drops the trailing "&"; with no fields, nothing is written and null is returned.
                allPostString = allPostString.Substring(0, allPostString.Length - 1);
            }
            else
                return allPostString;
            if (requestState.request != null)
            {
                System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
                byte[] data = encoding.GetBytes(allPostString);
                requestState.request.Method = "POST";
                requestState.request.KeepAlive = true;
                requestState.request.ContentType = "application/x-www-form-urlencoded";
                // ASCII gives one byte per character, so the string length equals the byte count.
                requestState.request.ContentLength = allPostString.Length;
                System.IO.Stream stream = requestState.request.GetRequestStream();
                stream.Write(data, 0, data.Length);
                if (stream != null)
                    stream.Close();
            }
            return allPostString;
        }

        /// <summary>
        /// Same encoding and trimming as AddPostData. For a=1 and b=x y it gives a=1&amp;b=x+y.
        /// </summary>
        protected virtual string AddQueryString(SinglePath path)
        {
            string allPostString = null;

            foreach (PostDataType data in path.queryString)
            {
                string str = null;
                if (data.needData == E_DataType.RawData)
                {
                    str = data.data;
                }
                else if (data.needData == E_DataType.ExternalData)
                {
                    str = GetPostData(data.data);
                }
                allPostString = allPostString + System.Web.HttpUtility.UrlEncode(data.name) + "="
                    + System.Web.HttpUtility.UrlEncode(str) + "&";
            }

            if (allPostString != null)
            {
                allPostString = allPostString.Substring(0, allPostString.Length - 1);
            }

            return allPostString;
        }
        #endregion Request helper functions


        #region functions as previously in UIFramework
        protected void LogError(string msg)
        {
            string text = LocalDnsName + msg;
            LogMessage(text);
            UpdateErrors(text);
        }

        protected void RequestDelay()
        {
            RandomUtils.RandomDelay(m_RunConditions.m_iRandFrom, m_RunConditions.m_iRandTo);
        }
        #region New category path scheme from test plans
        private void RunSingleCategory(TestPath category)
        {
            foreach (SinglePath singlePath in category.pathList)
            {
                if (singlePath.resourceFileList.Count > 0)
                {
                    ProcessResourceFile(singlePath);
                }
                RunSinglePath(singlePath);
                if (IsAborted())
                    return;
                RequestDelay();
            }
        }
        #endregion New category path scheme from test plans

        /// <summary>
        /// Paths with hidden fields take two requests: a fetch that captures field values, then a
        /// request posting them. Clearing requestData keeps the fetched page out of the second
        /// read.
        /// </summary>
        protected virtual void RunSinglePath(SinglePath path)
        {
            m_requestState.requireViewState = E_ViewState.No_Actions;
            if (path.hiddenInputData.Count > 0)
            {
                m_requestState.requireViewState = E_ViewState.Get_ViewState;
                SendWebRequest(path, m_cookies, m_requestState, m_idx, 0,
                    m_strConnectionGroupName);
                m_requestState.requireViewState = E_ViewState.Update_ViewState;
                m_requestState.requestData.Remove(0, m_requestState.requestData.Length);
                if (IsAborted())
                    return;
                RequestDelay();
            }

            SendWebRequest(path, m_cookies, m_requestState, m_idx, 0,
                m_strConnectionGroupName);
            m_requestState.requestData.Remove(0, m_requestState.requestData.Length);
            // Captured fields are used for one post only.
            m_requestState.m_HiddenDataArrayList.Clear();
        }
        #region Interfaces to UIFramework
        protected void LogMessage(string msg)
        {
            if (m_form != null)
                m_form.LogMessage(msg);
        }
        /// <summary>
        /// The form takes errors when present; otherwise listeners get them asynchronously.
        /// </summary>
        protected void UpdateErrors(string msg)
        {
            if (m_form != null)
                m_form.UpdateErrors(msg);
            else
            {
                if (m_ServerResultEventHandler != null)
                    m_ServerResultEventHandler.BeginInvoke(this, new ServerThreadError(msg), null, null);
            }
        }
        protected void UpdateRequests()
        {
            if (m_form != null)
                m_form.UpdateRequests();
        }
        protected void LogRequests(string threadName, uint latency, int dataLen, string methodName)
        {
            if (m_form != null)
                m_form.LogRequests(threadName, latency, dataLen, methodName);
            else
            {
                if (m_ServerResultEventHandler != null)
                {
                    ServerResult result = new ServerResult(
                        threadName, methodName, latency, dataLen, 0.0f);
                    m_ServerResultEventHandler.BeginInvoke(this, result, null, null);
                }
            }
        }

        protected bool IsAborted()
        {
            if ((m_form != null) && m_form.Aborted)
                return true;

            return false;
        }
        #endregion
        #endregion functions as previously in UIFramework
    }


}
