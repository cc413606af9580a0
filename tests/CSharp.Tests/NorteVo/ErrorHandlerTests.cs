using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using NorteVo;
using Xunit;

namespace CSharp.Tests.NorteVoTests
{
    public class ErrorHandlerTests
    {
        private static Exception Thrown(string pMessage)
        {
            try { throw new InvalidOperationException(pMessage); }
            catch (Exception ex) { return ex; }
        }

        // Mono keeps the event log as files when MONO_EVENTLOG_TYPE is local:<folder>; returns the entries of event source pSource.
        private static string[] WithLocalEventLog(string pSource, Action pAction)
        {
            string dir = Path.Combine(Path.GetTempPath(), "evlog-" + Guid.NewGuid().ToString("N"));
            string old = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE");
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + dir);
            try
            {
                pAction();
                return Directory.Exists(dir) ? Directory.GetFiles(dir, "*.log", SearchOption.AllDirectories).Select(File.ReadAllText).Where(e => e.Contains("Source: " + pSource + "\n")).ToArray() : new string[0];
            }
            finally
            {
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", old);
                if (Directory.Exists(dir)) Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void ErrorGoesToTheEventLogUnderTheApplicationAndVersion()
        {
            string[] entries = WithLocalEventLog("Insight v3.4", () =>
                ErrorHandler.UnhandledExceptionHandler(Thrown("disk full"), "Saving job 12", false, false, "U1", "Insight", "3.4", "ACME"));

            string entry = Assert.Single(entries);
            Assert.Contains("An error occurred.", entry);
            Assert.Contains("Saving job 12", entry);
            Assert.Contains("Application: Insight", entry);
            Assert.Contains("User ID: U1", entry);
            Assert.Contains("Message : disk full", entry);
            Assert.Contains("StackTrace: ", entry);
        }

        [Fact]
        public void UnreachableMailServerIsSwallowedAfterTheEventLogEntry()
        {
            TcpListener closed = new TcpListener(IPAddress.Loopback, 0);
            closed.Start();
            int port = ((IPEndPoint)closed.LocalEndpoint).Port;
            closed.Stop();

            string[] entries = WithLocalEventLog("Batch v1.0", () =>
                ErrorHandler.UnhandledExceptionHandler(Thrown("no route"), "", false, false, "U1", "Batch", "1.0", "ACME", null, "127.0.0.1", port, false, "user", "pw"));

            Assert.Contains("Message : no route", Assert.Single(entries));
        }

        [Fact]
        public void ShortOverloadLogsAnUnknownVersion()
        {
            string[] entries = WithLocalEventLog("Batch vUnknown", () => ErrorHandler.UnhandledExceptionHandler(Thrown("bad row"), "", false, false, "U1", "Batch"));

            string entry = Assert.Single(entries);
            Assert.Contains("Version: Unknown", entry);
        }

        [Fact]
        public void ErrorMailCarriesTheMessageAndDetailsToTheErrorsDesk()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            Task<string> received = Task.Run(() => ReceiveOneMail(listener));

            ErrorHandler.UnhandledExceptionHandler(Thrown("stock missing"), "Product 7", false, false, "U2", "Insight", "3.4", "ACME", null, "127.0.0.1", port, false, "mailer", "secret");

            Assert.True(received.Wait(60000), "no mail arrived");
            string mail = received.Result;
            Assert.Contains("MAIL FROM:<Insight_Errors@errors-desk.example>", mail);
            Assert.Contains("RCPT TO:<Errors@errors-desk.example>", mail);
            Assert.Contains("Subject: stock missing", mail);
            Assert.Contains("Client: ACME", mail);
            Assert.Contains("Product 7", mail);
            Assert.Contains("User ID: U2", mail);
        }

        // Minimal SMTP receiver (with AUTH, which the handler always does): returns the commands and data of one session.
        private static string ReceiveOneMail(TcpListener pListener)
        {
            StringBuilder session = new StringBuilder();
            using (TcpClient client = pListener.AcceptTcpClient())
            using (NetworkStream stream = client.GetStream())
            {
                StreamReader reader = new StreamReader(stream, Encoding.ASCII);
                StreamWriter writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
                writer.WriteLine("220 sink ESMTP");
                bool data = false;
                for (string line; (line = reader.ReadLine()) != null;)
                {
                    session.AppendLine(line);
                    if (data) { if (line == ".") { data = false; writer.WriteLine("250 queued"); } continue; }
                    string verb = line.Split(' ')[0].ToUpperInvariant();
                    if (verb == "EHLO") writer.WriteLine("250-sink\r\n250 AUTH PLAIN");
                    else if (verb == "AUTH") writer.WriteLine("235 accepted");
                    else if (verb == "DATA") { data = true; writer.WriteLine("354 go on"); }
                    else if (verb == "QUIT") { writer.WriteLine("221 bye"); break; }
                    else writer.WriteLine("250 ok");
                }
            }
            pListener.Stop();
            return session.ToString();
        }
    }
}
