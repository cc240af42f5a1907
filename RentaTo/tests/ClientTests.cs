/*
 * Drives a WebRequestBase subclass against a loopback HTTP server and checks both the raw requests
 * that arrive and the events or front-end calls the client produces. LocalServer answers every
 * request with the same small form holding a hidden __VIEWSTATE field and records a one-line
 * summary of each request in Seen. As an xUnit class fixture, one LocalServer is shared by all
 * tests in ClientTests, so the tests that compare Seen clear it under its lock when done. Run
 * executes a client on its own thread and collects its result events, while TestForm takes the
 * UIFramework route, counting requests and errors instead.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace RentaTo.Tests
{
    /// <summary>A local HTTP server that records what each request carried.</summary>
    public class LocalServer : IDisposable
    {
        /// <summary>
        /// Base address with a trailing slash; it is both the listener prefix and the root that
        /// test configs append "page", "form", "a" or "b" to.
        /// </summary>
        public readonly string Url;
        /// <summary>
        /// Filled by the serve thread and read by tests, so both sides lock on the list itself.
        /// </summary>
        public readonly List<string> Seen = new List<string>();
        private readonly HttpListener listener = new HttpListener();

        public LocalServer()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            listener.Prefixes.Add(Url);
            listener.Start();
            // Background thread, so a GetContext call still blocked does not keep the test process
            // alive.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                // GetContext throws once Dispose closes the listener, and returning here ends the
                // serve thread.
                try { ctx = listener.GetContext(); } catch { return; }
                // The body is read before recording, so POST data shows after "body=" and a GET
                // line ends with an empty "body=".
                string body = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                lock (Seen)
                {
                    // Absent headers format as empty text, which is why most expected lines read
                    // "cookie= x= ua=". PathAndQuery keeps the query as sent, so 'a b' appears as
                    // "q=a+b".
                    Seen.Add(string.Format("{0} {1} cookie={2} x={3} ua={4} body={5}", ctx.Request.HttpMethod,
                        ctx.Request.Url.PathAndQuery, ctx.Request.Headers["Cookie"], ctx.Request.Headers["X-Test"],
                        ctx.Request.UserAgent, body));
                }
                // Every path gets this page; "state42" is the value the client must scrape and
                // send back as __VIEWSTATE.
                byte[] page = System.Text.Encoding.ASCII.GetBytes(
                    "<form><input type=\"hidden\" name=\"__VIEWSTATE\" id=\"__VIEWSTATE\" value=\"state42\" /></form>");
                ctx.Response.OutputStream.Write(page, 0, page.Length);
                ctx.Response.Close();
            }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }

    public class TestClient : WebRequestBase
    {
        public TestClient(TestCategories tc, RunConditions rc) : base(tc, rc) { }
        public TestClient(UIFramework form) : base(form, 1) { }
        /// <summary>
        /// Answers PostData entries declared with type='name': the config entry name='type'
        /// type='name' ends up in the posted body as "type=ext-name".
        /// </summary>
        protected override string GetPostData(string type) { return "ext-" + type; }
    }

    /// <summary>A front end that counts what reaches it and aborts after three requests.</summary>
    public class TestForm : UIFramework
    {
        public readonly RunConditions Conditions = new RunConditions(1, 1, 0, true, false, 0, 0, 0, 0, 0, null, null);
        public int Requests;
        public readonly List<string> Errors = new List<string>();
        public override RunConditions RunConditions { get { return Conditions; } }
        /// <summary>
        /// Turns true once LogRequests has run three times, which is what stops the duration run in
        /// the form test.
        /// </summary>
        public override bool Aborted { get { return Requests >= 3; } }
        public override void LogRequests(string threadName, uint latency, int dataLen, string methodName) { Requests++; }
        public override void UpdateErrors(string msg) { Errors.Add(msg); }
    }

    public class ClientTests : IClassFixture<LocalServer>
    {
        private readonly LocalServer server;
        public ClientTests(LocalServer server) { this.server = server; }

        /// <summary>
        /// One category at 100% with two paths. "Get" carries a query, cookie, header and a
        /// percent-encoded user agent; "Post" fetches the page, scrapes __VIEWSTATE using the
        /// marker text 'value=', then posts it with two PostData fields.
        /// </summary>
        private TestCategories Load(string url)
        {
            return TestData.Load("<TestConfig><category comment='c' percentage='100'>" +
                "<path comment='Get'><URL>" + url + "page</URL><QueryString name='q' value='a b' />" +
                "<Cookie name='c' value='v' /><HTTPHeader name='X-Test' value='1' /><User-Agent name='User-Agent' value='Test%20UA' /></path>" +
                "<path comment='Post'><URL>" + url + "form</URL><HiddenInput name='__VIEWSTATE' value='value=' />" +
                "<PostData name='type' type='name' /><PostData name='raw' value='r' /></path>" +
                "</category></TestConfig>");
        }

        /// <summary>Runs one client on its own thread and gathers its events until it completes.</summary>
        private List<ServerResultBase> Run(TestCategories tc, int results)
        {
            var events = new List<ServerResultBase>();
            var client = new TestClient(tc, new RunConditions(1, 1, 0, false, false, 0, 0, 0, 0, 0, null, null));
            // Handlers may run on the client thread while Run reads the list, so every access
            // locks it.
            client.m_ServerResultEventHandler += (sender, r) => { lock (events) events.Add(r); };
            // The thread name matters: the first test marks any result whose thread name is not
            // "client" with a "?" so it cannot match.
            Thread t = new Thread(client.MainProcess) { Name = "client" };
            t.Start();
            t.Join(30000);
            // After the join, polls for up to about 5 seconds (100 × 50 ms) until the completion
            // event and at least the requested number of ServerResult events are present; if they
            // never arrive, the partial list is returned and the caller's assertions fail.
            for (int i = 0; i < 100; i++)
            {
                lock (events)
                    if (events.OfType<ServerThreadComplete>().Any() && events.OfType<ServerResult>().Count() >= results) break;
                Thread.Sleep(50);
            }
            // Returns a copy so callers can enumerate without holding the lock.
            lock (events) return events.ToList();
        }

        [Fact]
        public void ClientWithoutFormSendsEachPathAndReportsIt()
        {
            // Three results are expected because the Post path reports its page fetch
            // ("Post_Load") separately from the post itself.
            var events = Run(Load(server.Url), 3);
            Assert.Empty(events.OfType<ServerThreadError>().Select(e => e.strErrorMessage));
            lock (server.Seen)
            {
                // The GET of /form carries no cookie, header or agent, since those belong only to
                // the Get path; 'Test%20UA' arrives decoded as "Test UA". The POST body joins the
                // scraped state42, GetPostData's "ext-name" and the literal raw=r in config order.
                Assert.Equal(new[] {
                    "GET /page?q=a+b cookie=c=v x=1 ua=Test UA body=",
                    "GET /form cookie= x= ua= body=",
                    "POST /form cookie= x= ua= body=__VIEWSTATE=state42&type=ext-name&raw=r" }, server.Seen);
                server.Seen.Clear();
            }
            // Sorted, because the order in which results arrive is not asserted.
            Assert.Equal(new[] { "Get", "Post", "Post_Load" },
                events.OfType<ServerResult>().Select(r => r.strMethodName + (r.strThreadName == "client" ? "" : "?")).OrderBy(s => s));
            Assert.Single(events.OfType<ServerThreadComplete>());
        }

        [Fact]
        public void RefusedUrlGivesThreadError()
        {
            // Port 1 on loopback is expected to refuse; with 0 results wanted, polling stops as
            // soon as the completion event arrives.
            var events = Run(Load("http://127.0.0.1:1/"), 0);
            Assert.NotEmpty(events.OfType<ServerThreadError>());
            Assert.Empty(events.OfType<ServerResult>());
            Assert.Single(events.OfType<ServerThreadComplete>());
        }

        [Fact]
        public void HiddenFieldMissingFromThePageIsReportedAndNotPosted()
        {
            // Cleared first, because the shared fixture may still hold lines from tests that do
            // not clear it.
            lock (server.Seen) server.Seen.Clear();
            // NoField asks for a field the page lacks; NoMarker asks for __VIEWSTATE, which
            // exists, but with marker text 'data=' that the page does not contain.
            var events = Run(TestData.Load("<TestConfig><category comment='c' percentage='100'>" +
                "<path comment='NoField'><URL>" + server.Url + "a</URL><HiddenInput name='__EVENTVALIDATION' /><PostData name='raw' value='r' /></path>" +
                "<path comment='NoMarker'><URL>" + server.Url + "b</URL><HiddenInput name='__VIEWSTATE' value='data=' /><PostData name='raw' value='r' /></path>" +
                "</category></TestConfig>"), 2);
            // Exactly two "Could not find" errors are expected, one per path and in path order.
            Assert.Equal(new[] { "__EVENTVALIDATION", "__VIEWSTATE" }, events.OfType<ServerThreadError>()
                .Select(e => e.strErrorMessage).Where(m => m.Contains("Could not find")).Select(m => m.Contains("__EVENTVALIDATION") ? "__EVENTVALIDATION" : "__VIEWSTATE"));
            lock (server.Seen)
            {
                // Both paths still post after the error, with the unfound field left out, so each
                // body is only raw=r.
                Assert.Equal(new[] { "GET /a cookie= x= ua= body=", "POST /a cookie= x= ua= body=raw=r",
                    "GET /b cookie= x= ua= body=", "POST /b cookie= x= ua= body=raw=r" }, server.Seen);
                server.Seen.Clear();
            }
        }

        [Fact]
        public void FormGetsRequestsAndErrorsAndStopsADurationRun()
        {
            // Called only for its side effect: the form-based client gets no TestCategories
            // argument, so the static config loaded here is what it uses.
            Load(server.Url);
            using (TestForm form = new TestForm())
            {
                // In the duration run the client keeps sending until Aborted turns true after the
                // third LogRequests, so exactly three requests are counted.
                new TestClient(form).Process();
                Assert.Equal(3, form.Requests);
                Assert.Empty(form.Errors);
            }
            Load("http://127.0.0.1:1/");
            using (TestForm form = new TestForm())
            {
                // Conditions is readonly but its fields are not; with duration off against a
                // refused URL, the run is expected to log no requests and report three errors
                // through UpdateErrors.
                form.Conditions.m_bRunDuration = false;
                new TestClient(form).Process();
                Assert.Equal(0, form.Requests);
                Assert.Equal(3, form.Errors.Count);
            }
        }
    }
}
