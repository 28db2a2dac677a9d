// Stand-in for an SMTP server (no mail host here): listens on 127.0.0.1, takes every mail it is
// given (HELO/EHLO, MAIL, RCPT, DATA, RSET, NOOP, QUIT; no AUTH, no STARTTLS) and keeps it, in
// Messages and, when a folder is given, as a .eml file there.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SmtpServer
{
    public sealed class ReceivedMail
    {
        public string From;
        public List<string> To = new List<string>();
        public string Data;
    }

    public sealed class MailServer : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly string _folder;
        private readonly List<ReceivedMail> _messages = new List<ReceivedMail>();

        public MailServer(int port, string folder = null)
        {
            _folder = folder;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port { get { return ((IPEndPoint)_listener.LocalEndpoint).Port; } }

        public List<ReceivedMail> Messages { get { lock (_messages) return new List<ReceivedMail>(_messages); } }

        public void Dispose() { _listener.Stop(); }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    TcpClient client = _listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                var reader = new StreamReader(stream, Encoding.UTF8);
                var writer = new StreamWriter(stream, new UTF8Encoding(false)) { NewLine = "\r\n", AutoFlush = true };
                writer.WriteLine("220 localhost SMTP stand-in ready");
                var mail = new ReceivedMail();
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    string verb = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
                    switch (verb)
                    {
                        case "EHLO": writer.WriteLine("250-localhost"); writer.WriteLine("250 8BITMIME"); break;
                        case "HELO": writer.WriteLine("250 localhost"); break;
                        case "MAIL": mail = new ReceivedMail { From = Address(line) }; writer.WriteLine("250 OK"); break;
                        // RCPT is accepted in any order and for any address, even before MAIL; an
                        // RFC 5321 server answers 503 to a RCPT that comes before MAIL.
                        case "RCPT": mail.To.Add(Address(line)); writer.WriteLine("250 OK"); break;
                        // DATA is taken even when no RCPT came first, where RFC 5321 has the
                        // server refuse it with 503 or 554; dropping one leading dot from each
                        // line follows the standard's transparency rule.
                        case "DATA":
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>");
                            var data = new StringBuilder();
                            while ((line = reader.ReadLine()) != null && line != ".")
                                data.Append(line.StartsWith(".") ? line.Substring(1) : line).Append("\r\n");
                            mail.Data = data.ToString();
                            Keep(mail);
                            mail = new ReceivedMail();
                            writer.WriteLine("250 OK: queued");
                            break;
                        case "RSET": mail = new ReceivedMail(); writer.WriteLine("250 OK"); break;
                        case "NOOP": writer.WriteLine("250 OK"); break;
                        case "QUIT": writer.WriteLine("221 Bye"); return;
                        default: writer.WriteLine("502 Command not implemented"); break;
                    }
                }
            }
        }

        private static string Address(string line)
        {
            int start = line.IndexOf('<'), end = line.IndexOf('>');
            return start >= 0 && end > start ? line.Substring(start + 1, end - start - 1) : line.Substring(line.IndexOf(':') + 1).Trim();
        }

        private void Keep(ReceivedMail mail)
        {
            int count;
            lock (_messages) { _messages.Add(mail); count = _messages.Count; }
            if (_folder == null) return;
            Directory.CreateDirectory(_folder);
            File.WriteAllText(Path.Combine(_folder, DateTime.Now.ToString("yyyyMMdd_HHmmss_") + count + ".eml"),
                "X-Envelope-From: " + mail.From + "\r\nX-Envelope-To: " + string.Join(", ", mail.To) + "\r\n" + mail.Data);
        }
    }

    internal static class Program
    {
        // SmtpServer.exe [port (2525)] [folder for the .eml files (mail)]
        private static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 2525;
            string folder = args.Length > 1 ? args[1] : "mail";
            using (var server = new MailServer(port, Path.GetFullPath(folder)))
            {
                Console.WriteLine("SMTP stand-in on 127.0.0.1:{0}, mails kept in {1}", server.Port, Path.GetFullPath(folder));
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
