namespace mitetia.webSocket.wsXml.dispatcher.example {
    /// <summary>
    /// Example managed handler: answers a res document in the request's namespace whose param
    /// holds the request's param text upper-cased and the number of requests served; term logs
    /// that number. The "greeting" attribute of its handler element prefixes the text.
    /// </summary>
    public class CHandlerExample : global::mitetia.webSocket.wsXml.dispatcher.IHandler {
        private string m_strGreeting;
        private int m_iCount;

        public void init(global::mitetia.webSocket.wsXml.dispatcher.CHandler vCHandler, global::System.Xml.XmlElement vXmlElement) {
            m_strGreeting = vXmlElement.GetAttribute("greeting");
        }

        public string process(string str) {
            var vXmlDocument = new global::System.Xml.XmlDocument();
            vXmlDocument.LoadXml(str);
            var e = vXmlDocument.DocumentElement;
            int n = System.Threading.Interlocked.Increment(ref m_iCount);
            return string.Format("<res xmlns=\"{0}\" version=\"0.1\" id=\"{1}\" func=\"{2}\"><param><text>{3}</text><n>{4}</n></param></res>",
                System.Security.SecurityElement.Escape(e.NamespaceURI), System.Security.SecurityElement.Escape(e.GetAttribute("id")),
                System.Security.SecurityElement.Escape(e.GetAttribute("func")), System.Security.SecurityElement.Escape(m_strGreeting + e.InnerText.ToUpperInvariant()), n);
        }

        public void term() {
            global::Mitetia.Logging.bfLogging.WriteFmt("CHandlerExample::term", "", "served {0}", m_iCount);
        }
    }
}
