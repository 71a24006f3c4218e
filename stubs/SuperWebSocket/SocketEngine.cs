// Stand-in for the SuperSocket.SocketEngine part of the SuperSocket server package (not served):
// reads the servers that a configuration file names and stops them (005 starts each).
// Own code written from the callers in 005 (CService).
//
// Shape read (any root; the first superSocket element of the document):
//   <superSocket><servers>
//     <server name="n" serverType="Namespace.Class, Assembly" ip="127.0.0.1" port="10220"
//             security="None|Tls|Tls12" idleSessionTimeOut="300" anyOption="value">
//       <certificate filePath="x.pfx" password="..." />
//       <anyOption>inline XML text</anyOption>  or  <anyOption select="XPath in this file" />
//     </server>
//   </servers></superSocket>
// Every other attribute, and every other child element, is an entry of Config.Options; a child
// with select gives the outer XML of the node the XPath selects in the same file.
namespace SuperSocket.SocketEngine {
    using SuperSocket.SocketBase;

    public class Bootstrap {
        public System.Collections.Generic.List<IAppServer> AppServers = new System.Collections.Generic.List<IAppServer>();
        private readonly System.Xml.XmlDocument m_vXmlDocument = new System.Xml.XmlDocument();
        private readonly string m_strDir;

        public Bootstrap(string fnConfig) {
            m_vXmlDocument.Load(fnConfig);
            m_strDir = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fnConfig));
        }

        /// <summary>Creates and sets up every configured server; throws on the first bad one.</summary>
        public void Initialize() {
            foreach (System.Xml.XmlElement e in m_vXmlDocument.SelectNodes("//superSocket/servers/server")) {
                var c = new ServerConfig();
                foreach (System.Xml.XmlAttribute a in e.Attributes) {
                    switch (a.Name) {
                        case "name": c.Name = a.Value; break;
                        case "serverType": c.ServerType = a.Value; break;
                        case "ip": c.Ip = a.Value; break;
                        case "port": c.Port = int.Parse(a.Value); break;
                        case "security": c.Security = a.Value; break;
                        case "idleSessionTimeOut": c.IdleSessionTimeOut = int.Parse(a.Value); break;
                        default: c.Options[a.Name] = a.Value; break;
                    }
                }
                foreach (System.Xml.XmlNode n in e.ChildNodes) {
                    var ce = n as System.Xml.XmlElement;
                    if (ce == null) continue;
                    if (ce.Name == "certificate") {
                        c.CertificateFile = System.IO.Path.Combine(m_strDir, ce.GetAttribute("filePath")); // relative to the configuration
                        c.CertificatePassword = ce.GetAttribute("password");
                    }
                    else if (ce.HasAttribute("select")) {
                        var s = m_vXmlDocument.SelectSingleNode(ce.GetAttribute("select"));
                        if (s == null) throw new System.Exception(string.Format("server {0}: option {1} selects nothing", c.Name, ce.Name));
                        c.Options[ce.Name] = s.OuterXml;
                    }
                    else c.Options[ce.Name] = ce.InnerXml.Trim();
                }
                var t = System.Type.GetType(c.ServerType, true);
                var vIAppServer = (IAppServer)System.Activator.CreateInstance(t);
                vIAppServer.Setup(c);
                AppServers.Add(vIAppServer);
            }
        }

        public void Stop() {
            for (int i = AppServers.Count - 1; i >= 0; i--) AppServers[i].Stop();
        }
    }
}
