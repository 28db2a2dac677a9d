// Stand-in for Chilkat.Socket (ChilkatDotNet4.dll): a TCP client (System.Net.Sockets) that sends
// and receives strings in a chosen charset, as the licence-server exchange uses it.
using System;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;

namespace Chilkat
{
    public class Socket : IDisposable
    {
        private TcpClient _client;
        private Stream _stream;
        private Encoding _encoding = Encoding.Default;
        private string _charset = "ansi";

        public int MaxReadIdleMs { get; set; }
        public int MaxSendIdleMs { get; set; }

        public string StringCharset
        {
            get => _charset;
            set
            {
                _charset = value;
                try { _encoding = value == null || value.Equals("ansi", StringComparison.OrdinalIgnoreCase) ? Encoding.Default : Encoding.GetEncoding(value); }
                catch (ArgumentException) { _encoding = Encoding.Default; }
            }
        }

        public bool IsConnected => _client != null && _client.Connected;

        // Any code, the placeholders included, unlocks the component.
        public bool UnlockComponent(string unlockCode) => true;

        public bool Connect(string hostname, int port, bool ssl, int maxWaitMs)
        {
            Close(0);
            try
            {
                _client = new TcpClient();
                var pending = _client.BeginConnect(hostname, port, null, null);
                if (!pending.AsyncWaitHandle.WaitOne(maxWaitMs > 0 ? maxWaitMs : -1))
                {
                    Close(0);
                    return false;
                }
                _client.EndConnect(pending);
                _stream = _client.GetStream();
                if (ssl)
                {
                    var sslStream = new SslStream(_stream, false);
                    sslStream.AuthenticateAsClient(hostname);
                    _stream = sslStream;
                }
                return true;
            }
            catch (Exception)
            {
                Close(0);
                return false;
            }
        }

        public bool SendString(string stringToSend)
        {
            if (!IsConnected) return false;
            try
            {
                _client.SendTimeout = MaxSendIdleMs;
                byte[] data = _encoding.GetBytes(stringToSend ?? "");
                _stream.Write(data, 0, data.Length);
                _stream.Flush();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Waits up to MaxReadIdleMs for data, then returns what has arrived; Nothing on a timeout, a closed connection or an error.</summary>
        public string ReceiveString()
        {
            if (!IsConnected) return null;
            try
            {
                _client.ReceiveTimeout = MaxReadIdleMs;
                var buffer = new byte[65536];
                int n = _stream.Read(buffer, 0, buffer.Length);
                if (n <= 0) return null;
                var received = new MemoryStream();
                received.Write(buffer, 0, n);
                while (_client.Available > 0 && (n = _stream.Read(buffer, 0, Math.Min(buffer.Length, _client.Available))) > 0)
                    received.Write(buffer, 0, n);
                return _encoding.GetString(received.ToArray());
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// maxWaitMs is ignored in this stub: the stream and client are disposed at once. Chilkat
        /// uses maxWaitMs as the limit on the TLS shutdown handshake when it closes a secure
        /// connection.
        /// </summary>
        public void Close(int maxWaitMs)
        {
            try { _stream?.Dispose(); } catch (IOException) { }
            _client?.Close();
            _stream = null;
            _client = null;
        }

        public void Dispose() => Close(0);
    }
}
