// Stand-in for the SuperSocket.SocketBase part of the SuperSocket server package (not served):
// the server configuration, the close reasons and the interface the bootstrap starts servers by.
// Own code written from the callers in 005, 007 and 008.
namespace SuperSocket.SocketBase {

    public enum CloseReason { ServerShutdown, ClientClosing, ServerClosing, SocketError, TimeOut }

    /// <summary>One configured server: where it listens and the options its code reads.</summary>
    public class ServerConfig {
        public string Name;
        public string ServerType;
        public string Ip = "127.0.0.1";
        public int Port;
        /// <summary>"None" or a TLS protocol name ("Tls", "Tls12"); TLS needs CertificateFile.</summary>
        public string Security = "None";
        public string CertificateFile;
        public string CertificatePassword;
        /// <summary>Seconds without traffic after which a session is closed; 0 never.</summary>
        public int IdleSessionTimeOut;
        public System.Collections.Specialized.NameValueCollection Options = new System.Collections.Specialized.NameValueCollection();
    }

    public interface IAppServer {
        string Name { get; }
        ServerConfig Config { get; }
        void Setup(ServerConfig vServerConfig);
        bool Start();
        void Stop();
    }
}
