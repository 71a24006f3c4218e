// Stand-in for the SuperWebSocket server package (not served): a WebSocket server on a TCP
// listener, TLS when a certificate is configured, the handshakes draft-76 / hybi-00 (what
// WebSocket4Net sends for DraftHybi00) and RFC 6455 (framing handed on to
// System.Net.WebSockets.WebSocketProtocol), text messages both ways, close, idle timeout.
// Own code written from the callers in 007 and 008; one thread per session reads its messages.
namespace SuperWebSocket {
    using SuperSocket.SocketBase;
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;

    public delegate void SessionEventHandler<TSession>(TSession session);
    public delegate void SessionEventHandler<TSession, TEventArgs>(TSession session, TEventArgs value);

    public class WebSocketServer<TSession> : IAppServer where TSession : WebSocketSession<TSession>, new() {
        private TcpListener m_vTcpListener;
        private System.Threading.Timer m_vTimerIdle;
        private System.Security.Cryptography.X509Certificates.X509Certificate2 m_vCertificate;
        private readonly System.Collections.Generic.Dictionary<string, TSession> m_dictSession = new System.Collections.Generic.Dictionary<string, TSession>();

        public event SessionEventHandler<TSession> NewSessionConnected;
        public event SessionEventHandler<TSession, string> NewMessageReceived;
        public event SessionEventHandler<TSession, CloseReason> SessionClosed;

        public ServerConfig Config { get; private set; }
        public string Name { get { return Config.Name; } }

        public void Setup(ServerConfig vServerConfig) {
            // Only stores the configuration. Nothing is checked or prepared here, so a bad
            // address, port or certificate first fails in Start. SuperSocket's Setup validates the
            // configuration and reports failure through its bool result.
            Config = vServerConfig;
        }

        protected virtual void OnStartup() { }
        protected virtual void OnStopped() { }

        /// <summary>Runs OnStartup, then listens; sessions come only after OnStartup is done.</summary>
        public bool Start() {
            if (!string.IsNullOrEmpty(Config.CertificateFile) && !string.Equals(Config.Security, "None", StringComparison.OrdinalIgnoreCase))
                m_vCertificate = new System.Security.Cryptography.X509Certificates.X509Certificate2(Config.CertificateFile, Config.CertificatePassword);
            OnStartup();
            IPAddress ip = Config.Ip == "Any" ? IPAddress.Any : IPAddress.Parse(Config.Ip);
            var l = new TcpListener(ip, Config.Port);
            l.Start();
            m_vTcpListener = l;
            // The idle sweep runs every second and closes a session whenever its
            // IdleSessionTimeOut is above zero and has passed. SuperSocket instead clears idle
            // sessions only when clearIdleSession is enabled, and at its own interval.
            m_vTimerIdle = new System.Threading.Timer(s => idleCheck(), null, 1000, 1000);
            var t = new System.Threading.Thread(() => acceptLoop(l)) { IsBackground = true, Name = "accept " + Config.Name };
            t.Start();
            // Start always returns true here. A port that is in use, a bad address or an
            // unreadable certificate throws from the calls above instead, whereas SuperSocket's
            // Start reports such failures by returning false.
            return true;
        }

        /// <summary>Stops listening, closes every session (SessionClosed fires), then OnStopped.</summary>
        public void Stop() {
            var l = m_vTcpListener;
            if (l == null) return;
            m_vTcpListener = null;
            l.Stop();
            m_vTimerIdle.Dispose();
            foreach (var s in GetAllSessions()) s.Close(CloseReason.ServerShutdown);
            OnStopped();
        }

        private TSession[] GetAllSessions() {
            lock (m_dictSession) {
                var a = new TSession[m_dictSession.Count];
                m_dictSession.Values.CopyTo(a, 0);
                return a;
            }
        }

        private void idleCheck() {
            var dtNow = DateTime.Now;
            foreach (var s in GetAllSessions())
                if (s.IdleSessionTimeOut > 0 && (dtNow - s.LastActiveTime).TotalSeconds >= s.IdleSessionTimeOut) s.Close(CloseReason.TimeOut);
        }

        private void acceptLoop(TcpListener l) {
            while (m_vTcpListener == l) {
                TcpClient c;
                try { c = l.AcceptTcpClient(); }
                catch (Exception) { return; }
                var t = new System.Threading.Thread(() => sessionRun(c)) { IsBackground = true };
                t.Start();
            }
        }

        private void sessionRun(TcpClient c) {
            var s = new TSession();
            try {
                c.ReceiveTimeout = 30000;
                System.IO.Stream st = c.GetStream();
                if (m_vCertificate != null) {
                    var ssl = new System.Net.Security.SslStream(st, false);
                    ssl.AuthenticateAsServer(m_vCertificate, false, System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls12, false);
                    st = ssl;
                }
                var p = CProtocol.gHandshake(st, m_vCertificate != null);
                c.ReceiveTimeout = 0;
                s.init(this, c, p, Config.IdleSessionTimeOut);
            }
            catch (Exception) {
                c.Close();
                return;
            }
            lock (m_dictSession) m_dictSession[s.IdentityKey] = s;
            try {
                NewSessionConnected?.Invoke(s);
                string str;
                while (s.m_bOpen && (str = s.m_vCProtocol.receive()) != null) {
                    s.LastActiveTime = DateTime.Now;
                    NewMessageReceived?.Invoke(s, str);
                }
                s.Close(CloseReason.ClientClosing);
            }
            catch (Exception) {
                s.Close(s.m_bOpen ? CloseReason.SocketError : CloseReason.ServerClosing);
            }
        }

        internal void sessionClosed(TSession s, CloseReason r) {
            lock (m_dictSession) m_dictSession.Remove(s.IdentityKey);
            // A failing handler must not end the thread that closes (session, idle timer).
            try { SessionClosed?.Invoke(s, r); } catch (Exception) { }
        }
    }

    public class WebSocketSession<TSession> where TSession : WebSocketSession<TSession>, new() {
        private WebSocketServer<TSession> m_vServer;
        private TcpClient m_vTcpClient;
        internal CProtocol m_vCProtocol;
        internal volatile bool m_bOpen;
        private int m_iClosed;

        public string IdentityKey { get; private set; }
        public IPEndPoint RemoteEndPoint { get; private set; }
        public string Origin { get { return m_vCProtocol.m_strOrigin; } }
        public int IdleSessionTimeOut { get; set; }
        internal DateTime LastActiveTime;

        internal void init(WebSocketServer<TSession> vServer, TcpClient c, CProtocol p, int iIdle) {
            m_vServer = vServer;
            m_vTcpClient = c;
            m_vCProtocol = p;
            IdentityKey = Guid.NewGuid().ToString();
            RemoteEndPoint = (IPEndPoint)c.Client.RemoteEndPoint;
            IdleSessionTimeOut = iIdle;
            LastActiveTime = DateTime.Now;
            m_bOpen = true;
        }

        /// <summary>Sends one text message; nothing when the session is closed.</summary>
        public void SendResponse(string message) {
            if (!m_bOpen) return;
            LastActiveTime = DateTime.Now;
            m_vCProtocol.send(message);
        }

        /// <summary>The application's close: SessionClosed comes later, on a pool thread, not within this call.</summary>
        public void Close() { Close(CloseReason.ServerClosing, false); }

        /// <summary>Sends the close frame and drops the connection; SessionClosed fires once.</summary>
        internal void Close(CloseReason reason, bool bReportHere = true) {
            if (System.Threading.Interlocked.Exchange(ref m_iClosed, 1) != 0) return;
            m_bOpen = false;
            try { if (reason != CloseReason.SocketError) m_vCProtocol.close(); } catch (Exception) { }
            try { m_vTcpClient.Close(); } catch (Exception) { }
            if (bReportHere) m_vServer.sessionClosed((TSession)this, reason);
            else System.Threading.ThreadPool.QueueUserWorkItem(o => m_vServer.sessionClosed((TSession)this, reason));
        }
    }

    /// <summary>The two handshakes and their framings.</summary>
    internal abstract class CProtocol {
        internal string m_strOrigin = "";
        protected System.IO.Stream m_vStream;
        protected readonly object m_lockSend = new object();

        internal abstract string receive();
        internal abstract void send(string str);
        internal abstract void close();

        internal static CProtocol gHandshake(System.IO.Stream st, bool bTls) {
            // Request line and headers, up to the empty line.
            var ms = new System.IO.MemoryStream();
            while (true) {
                int b = st.ReadByte();
                if (b < 0) throw new Exception("closed during handshake");
                ms.WriteByte((byte)b);
                if (ms.Length > 16384) throw new Exception("handshake too long");
                if (ms.Length >= 4) {
                    var a = ms.GetBuffer();
                    long n = ms.Length;
                    if (a[n - 4] == 13 && a[n - 3] == 10 && a[n - 2] == 13 && a[n - 1] == 10) break;
                }
            }
            var lines = Encoding.UTF8.GetString(ms.ToArray()).Split(new[] { "\r\n" }, StringSplitOptions.None);
            var req = lines[0].Split(' ');
            if (req.Length < 3 || req[0] != "GET") throw new Exception("not a WebSocket request");
            var h = new System.Collections.Generic.Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string v;
            for (int i = 1; i < lines.Length; i++) {
                int k = lines[i].IndexOf(':');
                if (k <= 0) continue;
                // Only the one space after the colon goes: the draft-76 keys count their spaces.
                v = lines[i].Substring(k + 1);
                h[lines[i].Substring(0, k).Trim()] = v.StartsWith(" ") ? v.Substring(1) : v;
            }
            CProtocol p;
            var sb = new StringBuilder();
            if (h.TryGetValue("Sec-WebSocket-Key", out v)) {
                // RFC 6455: accept = base64(SHA1(key + fixed GUID)).
                string accept;
                using (var sha1 = System.Security.Cryptography.SHA1.Create())
                    accept = Convert.ToBase64String(sha1.ComputeHash(Encoding.ASCII.GetBytes(v + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                sb.Append("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\n");
                sb.AppendFormat("Sec-WebSocket-Accept: {0}\r\n\r\n", accept);
                writeAscii(st, sb.ToString());
                p = new CProtocolRfc6455(st);
            }
            else if (h.ContainsKey("Sec-WebSocket-Key1") && h.ContainsKey("Sec-WebSocket-Key2")) {
                // draft-76 / hybi-00: MD5 of the two key numbers (big endian) and 8 bytes of body.
                var key3 = new byte[8];
                for (int n = 0; n < 8;) {
                    int r = st.Read(key3, n, 8 - n);
                    if (r <= 0) throw new Exception("closed during handshake");
                    n += r;
                }
                var buf = new byte[16];
                keyNumber(h["Sec-WebSocket-Key1"], buf, 0);
                keyNumber(h["Sec-WebSocket-Key2"], buf, 4);
                Array.Copy(key3, 0, buf, 8, 8);
                byte[] md5;
                using (var m = System.Security.Cryptography.MD5.Create()) md5 = m.ComputeHash(buf);
                string host;
                h.TryGetValue("Host", out host);
                sb.Append("HTTP/1.1 101 WebSocket Protocol Handshake\r\nUpgrade: WebSocket\r\nConnection: Upgrade\r\n");
                if (h.TryGetValue("Origin", out v)) sb.AppendFormat("Sec-WebSocket-Origin: {0}\r\n", v);
                sb.AppendFormat("Sec-WebSocket-Location: {0}://{1}{2}\r\n", bTls ? "wss" : "ws", host, req[1]);
                if (h.TryGetValue("Sec-WebSocket-Protocol", out v)) sb.AppendFormat("Sec-WebSocket-Protocol: {0}\r\n", v);
                sb.Append("\r\n");
                var a = Encoding.ASCII.GetBytes(sb.ToString());
                Array.Resize(ref a, a.Length + 16);
                Array.Copy(md5, 0, a, a.Length - 16, 16);
                st.Write(a, 0, a.Length);
                st.Flush();
                p = new CProtocolHybi00(st);
            }
            else {
                writeAscii(st, "HTTP/1.1 400 Bad Request\r\nConnection: close\r\n\r\n");
                throw new Exception("no WebSocket key");
            }
            if (h.TryGetValue("Origin", out v) || h.TryGetValue("Sec-WebSocket-Origin", out v)) p.m_strOrigin = v;
            return p;
        }

        private static void keyNumber(string key, byte[] buf, int off) {
            long digits = 0;
            int spaces = 0;
            foreach (char ch in key) {
                if (ch >= '0' && ch <= '9') digits = digits * 10 + (ch - '0');
                else if (ch == ' ') spaces++;
            }
            if (spaces == 0) throw new Exception("bad key");
            uint u = (uint)(digits / spaces);
            buf[off] = (byte)(u >> 24); buf[off + 1] = (byte)(u >> 16); buf[off + 2] = (byte)(u >> 8); buf[off + 3] = (byte)u;
        }

        private static void writeAscii(System.IO.Stream st, string s) {
            var a = Encoding.ASCII.GetBytes(s);
            st.Write(a, 0, a.Length);
            st.Flush();
        }
    }

    /// <summary>draft-76 / hybi-00 frames: 0x00 text 0xFF; 0xFF 0x00 closes.</summary>
    internal class CProtocolHybi00 : CProtocol {
        internal CProtocolHybi00(System.IO.Stream st) { m_vStream = st; }

        internal override string receive() {
            while (true) {
                int t = m_vStream.ReadByte();
                if (t < 0) return null;
                if ((t & 0x80) == 0) {
                    var ms = new System.IO.MemoryStream();
                    int b;
                    while ((b = m_vStream.ReadByte()) != 0xFF) {
                        if (b < 0) return null;
                        ms.WriteByte((byte)b);
                    }
                    if (t == 0) return Encoding.UTF8.GetString(ms.ToArray());
                    continue;
                }
                // Length-prefixed frame: 0xFF 0x00 is the close, others are skipped.
                long len = 0;
                int c;
                do {
                    c = m_vStream.ReadByte();
                    if (c < 0) return null;
                    len = len * 128 + (c & 0x7F);
                } while ((c & 0x80) != 0);
                if (t == 0xFF && len == 0) return null;
                for (long i = 0; i < len; i++) if (m_vStream.ReadByte() < 0) return null;
            }
        }

        internal override void send(string str) {
            var a = Encoding.UTF8.GetBytes(str);
            var f = new byte[a.Length + 2];
            Array.Copy(a, 0, f, 1, a.Length);
            f[a.Length + 1] = 0xFF;
            lock (m_lockSend) { m_vStream.Write(f, 0, f.Length); m_vStream.Flush(); }
        }

        internal override void close() {
            lock (m_lockSend) { m_vStream.Write(new byte[] { 0xFF, 0x00 }, 0, 2); m_vStream.Flush(); }
        }
    }

    /// <summary>RFC 6455 frames, through the framing of System.Net.WebSockets.WebSocketProtocol.</summary>
    internal class CProtocolRfc6455 : CProtocol {
        private readonly System.Net.WebSockets.WebSocket m_vWebSocket;

        internal CProtocolRfc6455(System.IO.Stream st) {
            m_vStream = st;
            m_vWebSocket = System.Net.WebSockets.WebSocketProtocol.CreateFromStream(st, true, null, TimeSpan.FromSeconds(30));
        }

        internal override string receive() {
            var buf = new byte[8192];
            var ms = new System.IO.MemoryStream();
            while (true) {
                var r = m_vWebSocket.ReceiveAsync(new ArraySegment<byte>(buf), System.Threading.CancellationToken.None).GetAwaiter().GetResult();
                if (r.MessageType == System.Net.WebSockets.WebSocketMessageType.Close) return null;
                ms.Write(buf, 0, r.Count);
                if (!r.EndOfMessage) continue;
                if (r.MessageType == System.Net.WebSockets.WebSocketMessageType.Text) return Encoding.UTF8.GetString(ms.ToArray());
                // A complete binary message is read and dropped, and the loop waits for the next
                // one. SuperWebSocket raises NewDataReceived for binary messages, but this stub
                // has no such event.
                ms.SetLength(0);
            }
        }

        internal override void send(string str) {
            var a = Encoding.UTF8.GetBytes(str);
            lock (m_lockSend) m_vWebSocket.SendAsync(new ArraySegment<byte>(a), System.Net.WebSockets.WebSocketMessageType.Text, true, System.Threading.CancellationToken.None).GetAwaiter().GetResult();
        }

        internal override void close() {
            lock (m_lockSend) {
                var t = m_vWebSocket.CloseOutputAsync(System.Net.WebSockets.WebSocketCloseStatus.NormalClosure, "", System.Threading.CancellationToken.None);
                t.Wait(2000);
            }
        }
    }
}
