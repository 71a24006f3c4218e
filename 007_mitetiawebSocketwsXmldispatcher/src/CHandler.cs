/*
 * Loads the handler list from an XML configuration and shuts it down again. gInit walks every
 * handler element in document order and requires id and ns. It creates either a native CDll from
 * the dll attribute or a managed class from classAssembly, then calls its init. The static array
 * keeps that order, which dispatch uses to pick the first matching handler; gTerm calls term on
 * each entry and clears the array.
 */
namespace mitetia.webSocket.wsXml.dispatcher {
    public class CHandler {

        public static void gInit(string strConfig) {
            string[] p;

            string str;

            System.Xml.XmlDocument vXmlDocument = new global::System.Xml.XmlDocument();

            global::Mitetia.Logging.bfLogging.Write("CHandler::gInit", "", "B");

            vXmlDocument.LoadXml(strConfig);

            var n = vXmlDocument.DocumentElement.SelectNodes(@"/global/impl/handlers/handler");

            m_gaCHandler = new mitetia.webSocket.wsXml.dispatcher.CHandler[0];
            
            global::System.Xml.XmlElement eltHandler;
            global::System.Reflection.Assembly vAssembly;
            global::System.Type vType;

            for (int i = 0; i <= n.Count - 1; i++) {

                eltHandler = (global::System.Xml.XmlElement)n[i];

                // The array grows by one per element, so a failure leaves the handlers already
                // initialized in place for gTerm.
                global::System.Array.Resize(ref m_gaCHandler, m_gaCHandler.Length + 1);
                m_gaCHandler[i] = new CHandler();
                
                m_gaCHandler[i].m_strId = eltHandler.GetAttribute("id");
                if (m_gaCHandler[i].m_strId == "") {
                    // Clearing the slot makes gTerm skip it, while a missing ns leaves an entry
                    // whose m_vIHandler is still null, which gTerm also checks.
                    m_gaCHandler[i] = null;
                    throw new global::System.Exception("id is mandatory");
                }

                global::Mitetia.Logging.bfLogging.WriteFmt("CHandler::gInit", "", "B INIT {0}/{1} HANDLER[{2}]", (i + 1), n.Count, m_gaCHandler[i].m_strId);

                m_gaCHandler[i].m_strNs = eltHandler.GetAttribute("ns");
                if (m_gaCHandler[i].m_strNs == "") throw new global::System.Exception("ns is mandatory");

                str = eltHandler.GetAttribute("dll");
                if (str != "") {
                    m_gaCHandler[i].m_bManaged = false;
                    m_gaCHandler[i].m_vIHandler = new mitetia.webSocket.wsXml.dispatcher.CDll(str, global::Mitetia.Logging.CLoggingEnvironment.m_gCLoggingEnvironmentDefault);
                }
                else {
                    str = eltHandler.GetAttribute("classAssembly");
                    if (str == "") throw new global::System.Exception("no dll/classAssembly");
                    m_gaCHandler[i].m_bManaged = true;
                    // The value is split on commas into an assembly name and a type name: for
                    // example, "Lib,Lib.Handler" loads assembly Lib and creates type Lib.Handler.
                    p = str.Split(',');

                    vAssembly = global::System.Reflection.Assembly.Load(p[0]);
                    vType = vAssembly.GetType(p[1]);
                    m_gaCHandler[i].m_vIHandler = (IHandler)System.Activator.CreateInstance(vType);
                }
                // Each handler receives its own CHandler and XML element, so it can read its own
                // attributes.
                m_gaCHandler[i].m_vIHandler.init(m_gaCHandler[i], eltHandler);

                global::Mitetia.Logging.bfLogging.WriteFmt("CHandler::gInit", "", "E INIT {0}/{1} HANDLER[{2}]", (i + 1), n.Count, m_gaCHandler[i].m_strId);
            }

            global::Mitetia.Logging.bfLogging.Write("CHandler::gInit", "", "E");
        }
        public static void gTerm() {
            global::Mitetia.Logging.bfLogging.Write("CHandler::gTerm", "", "B");
            if (m_gaCHandler != null) {
                for (int i = 0; i <= m_gaCHandler.Length - 1; i = checked(i + 1)) {
                    // Null slots come from a gInit run that stopped on a missing id.
                    if (m_gaCHandler[i] == null) continue;
                    global::Mitetia.Logging.bfLogging.WriteFmt("CHandler::gTerm", "", "B TERM {0}/{1} HANDLER[{2}]", (i + 1), m_gaCHandler.Length, m_gaCHandler[i].m_strId);
                    if (m_gaCHandler[i].m_vIHandler != null) m_gaCHandler[i].m_vIHandler.term();
                    global::Mitetia.Logging.bfLogging.WriteFmt("CHandler::gTerm", "", "E TERM {0}/{1} HANDLER[{2}]", (i + 1), m_gaCHandler.Length, m_gaCHandler[i].m_strId);
                    m_gaCHandler[i] = null;
                }
                m_gaCHandler = null;
            }

            global::Mitetia.Logging.bfLogging.Write("CHandler::gTerm", "", "E");
        }

        internal static CHandler[] m_gaCHandler;
        internal bool m_bManaged;
        /// <summary>
        /// Holds a regular expression that dispatch matches against a request's namespace.
        /// </summary>
        internal string m_strNs;
        internal string m_strId;
        internal IHandler m_vIHandler;
    }
}
