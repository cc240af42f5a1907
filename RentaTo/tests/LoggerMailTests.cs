/*
 * Checks Logger's file output and EmailManage.Send. The logger test points USERPROFILE at a fresh
 * temporary folder so the StressLog directory it inspects holds only this run's files, then checks
 * names, stamps and contents of the three files written. The mail test plays a minimal SMTP server
 * on loopback port 25, records every line the client sends, and checks the envelope and message
 * text.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace RentaTo.Tests
{
    public class LoggerMailTests
    {
        [Fact]
        public void LoggerWritesItsThreeFiles()
        {
            // A GUID in "N" format has no dashes, giving a unique folder that no other run can
            // have filled.
            string home = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            // Sets the variable for the whole process; the asserted paths show the logger placing
            // StressLog under it.
            Environment.SetEnvironmentVariable("USERPROFILE", home);
            Logger logger = new Logger("T1");
            // Each PerfData becomes one CSV line of its four values, for example ("Get", 12, 300,
            // 25) gives "Get,12,300,25".
            logger.LogRawData(new ArrayList { new PerfData("Get", 12, 300, 25), new PerfData("Post", 7, 40, 0) });
            logger.LogError("refused");
            logger.LogResults("table");
            // Disposed before reading, so all three files are written out and closed.
            logger.Dispose();

            string dir = home + "\\StressLog";
            string raw = Directory.GetFiles(dir, "RawData_T1*.csv").Single();
            // The stamp is whatever follows the name prefix; the regex wants a year-month-day,
            // then T, then hyphens where a time would have colons, which Windows file names do not
            // allow.
            string stamp = Path.GetFileNameWithoutExtension(raw).Substring("RawData_T1".Length);
            Assert.Matches(@"^\d{4}-\d\d-\d\dT\d\d-\d\d-\d\d$", stamp);
            Assert.Equal(new[] { "Get,12,300,25", "Post,7,40,0" }, File.ReadAllLines(raw));
            // An error line carries a prefix ending in " - " before the message.
            Assert.EndsWith(" - refused", File.ReadAllLines(Path.Combine(dir, "Errors_RawData_T1" + stamp + ".txt")).Single());
            Assert.Equal(new[] { "table" }, File.ReadAllLines(Path.Combine(dir, "Results_RawData_T1" + stamp + ".txt")));
            // Exactly the raw, error and results files, all sharing one stamp.
            Assert.Equal(3, Directory.GetFiles(dir).Length);
        }

        [Fact]
        public void SendReachesALoopbackSmtpServer()
        {
            // A minimal SMTP server on 127.0.0.1:25, where SmtpServer points.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 25);
            listener.Start();
            var received = new StringBuilder();
            Thread server = new Thread(() =>
            {
                using (TcpClient c = listener.AcceptTcpClient())
                using (var reader = new StreamReader(c.GetStream()))
                using (var writer = new StreamWriter(c.GetStream()) { AutoFlush = true, NewLine = "\r\n" })
                {
                    // The 220 greeting must come first, before the client sends any command.
                    writer.WriteLine("220 test");
                    bool data = false;
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        received.AppendLine(line);
                        // Inside DATA, every line up to a lone "." is message content,
                        // acknowledged once at the end; outside it, DATA gets 354, QUIT gets 221
                        // and ends the loop, and any other command gets 250 so the client
                        // proceeds.
                        if (data) { if (line == ".") { data = false; writer.WriteLine("250 ok"); } continue; }
                        if (line.StartsWith("DATA")) { data = true; writer.WriteLine("354 go"); }
                        else if (line.StartsWith("QUIT")) { writer.WriteLine("221 bye"); break; }
                        else writer.WriteLine("250 ok");
                    }
                }
            });
            server.Start();
            try
            {
                EmailManage.Send("someone@localhost", "Results", "the tables");
                // True only if the client reached QUIT within 10 seconds.
                Assert.True(server.Join(10000));
            }
            finally
            {
                // Stopped in finally so port 25 is released even when an assertion fails.
                listener.Stop();
            }
            string mail = received.ToString();
            // The optional space accepts both "MAIL FROM:<...>" and "MAIL FROM: <...>".
            Assert.Matches("MAIL FROM: ?<rentato@localhost>", mail);
            Assert.Matches("RCPT TO: ?<someone@localhost>", mail);
            Assert.Contains("Subject: Results", mail);
            Assert.Contains("the tables", mail);

            // Pins down that a null subject surfaces as a NullReferenceException.
            Assert.Throws<NullReferenceException>(() => EmailManage.Send("someone@localhost", null, "body"));
        }
    }
}
