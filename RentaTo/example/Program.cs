/*
 * Runs a configured set of test paths against web servers with a chosen number of threads and
 * iterations, then reports latency percentiles. Main gives each thread its own ExampleClient, and
 * all clients share one handler. The clients raise the handler asynchronously. The handler
 * collects successful request timings, writes errors to the console and the log, and counts
 * threads as they finish. Main polls that count until it reaches zero. It then builds an overall
 * table and a per-method table, prints them, logs them and can mail them.
 */
using System;
using System.Collections;
using System.Threading;

namespace RentaTo.Example
{
    /// <summary>
    /// The test client: each thread runs one through MainProcess.
    /// </summary>
    public class ExampleClient : WebRequestBase
    {
        /// <summary>
        /// No form is attached through this base constructor, so timings and errors reach callers
        /// only through m_ServerResultEventHandler.
        /// </summary>
        public ExampleClient(RunConditions runConditions)
            : base(PathConfig.m_TestCategories, runConditions)
        {
        }

        /// <summary>
        /// Answers a post field whose type attribute asks for external data.
        /// </summary>
        protected override string GetPostData(string type)
        {
            // Each post, query or cookie field marked for external data gets a fresh random name
            // on every call.
            return RandomUtils.GenerateName();
        }
    }

    /// <summary>
    /// Runs a test-path file with a number of threads and iterations, then prints, logs and mails
    /// the latency percentiles.
    /// Usage: mono RentaTo.Example.exe paths.xml threads iterations [mailTo]
    /// </summary>
    public class Program
    {
        public static int Main(string[] args)
        {
            // Fewer than three arguments prints usage and exits with code 2; int.Parse below
            // throws on non-numeric counts.
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: RentaTo.Example.exe <paths.xml> <threads> <iterations> [mailTo]");
                return 2;
            }
            int threads = int.Parse(args[1]);
            string mailTo = args.Length > 3 ? args[3] : null;

            PathConfig.Process(args[0]);
            PathConfig.m_TestCategories.m_iGarraBexThreads = threads;
            PathConfig.AdjustThreads();
            RunConditions runConditions = new RunConditions(threads, int.Parse(args[2]), 0, false, true,
                0, 0, 0, 1, 0, mailTo, "RentaTo example");

            Logger logger = new Logger("Example");
            // The handler runs through BeginInvoke on pool threads, so adds from several clients
            // can overlap; the synchronized wrapper serializes them.
            ArrayList perfData = ArrayList.Synchronized(new ArrayList());
            // Each ServerThreadComplete lowers this by one; Main waits until it reaches zero.
            int running = threads;
            ServerResultEventHandler handler = delegate(object sender, ServerResultBase result)
            {
                if (result is ServerResult)
                {
                    ServerResult r = (ServerResult)result;
                    perfData.Add(new PerfData(r.strMethodName, (int)r.uiLatency, r.iDataLen, (ushort)(r.iRPS * 10)));
                }
                else if (result is ServerThreadError)
                {
                    Console.Error.WriteLine(((ServerThreadError)result).strErrorMessage);
                    logger.LogError(((ServerThreadError)result).strErrorMessage);
                }
                else if (result is ServerThreadComplete)
                {
                    Interlocked.Decrement(ref running);
                }
            };

            for (int i = 1; i <= threads; i++)
            {
                ExampleClient client = new ExampleClient(runConditions);
                client.m_ServerResultEventHandler += handler;
                Thread thread = new Thread(new ThreadStart(client.MainProcess));
                // Names run Client1 to ClientN. Results and errors carry the name, and a login
                // uses it as the connection group.
                thread.Name = "Client" + i;
                thread.Start();
            }
            // Polls every 50 ms instead of joining the threads.
            while (Thread.VolatileRead(ref running) > 0)
            {
                Thread.Sleep(50);
            }

            ArrayList percentiles = ConfigManage.GetPercentiles();
            ArrayList allRequests = new ArrayList();
            Percentile.GetPercentileAllRequests(perfData, percentiles, allRequests, false);
            // With no timings collected, exits with code 1 and prints no tables.
            if (allRequests.Count == 0)
            {
                Console.Error.WriteLine("No request succeeded.");
                logger.Dispose();
                return 1;
            }
            // The per-method table keeps the all-requests row first and sorts the methods by name.
            ArrayList perMethod = new ArrayList(allRequests);
            Percentile.GetPercentileBreakdown(perfData, percentiles, perMethod, false);
            string tables = "All requests\r\n" + Percentile.ConstructPercentileResults(allRequests, false)
                + "\r\nPer method\r\n" + Percentile.ConstructPercentileResults(perMethod, false);
            Console.Write(tables);

            // The log is written and disposed before the optional mail is sent.
            logger.LogRawData(perfData);
            logger.LogResults(tables);
            logger.Dispose();
            if (mailTo != null)
            {
                EmailManage.Send(mailTo, "RentaTo example results", tables);
            }
            return 0;
        }
    }
}
