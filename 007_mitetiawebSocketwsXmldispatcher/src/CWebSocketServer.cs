/*
 * Runs the WebSocket server that routes each XML request string to a configured handler. OnStartup
 * subscribes to connect, message and close events, then sets up the session table and handlers
 * through CGlobal; OnStopped tears them down. Each message refreshes the session's activity time
 * and is dispatched by its namespace to the first matching handler. The handler's reply, or an XML
 * error document, is sent back.
 */
namespace mitetia.webSocket.wsXml.dispatcher {

    public class CWebSocketServer : SuperWebSocket.WebSocketServer<mitetia.webSocket.wsXml.dispatcher.CWebSocketSession> {
        #region Constructors


        public CWebSocketServer() {
            
        }
        #endregion
        #region Overrides

        protected override void OnStartup() {
            this.NewMessageReceived += new SuperWebSocket.SessionEventHandler<CWebSocketSession, string>(this.dgNewMessageReceived);
            this.SessionClosed += new SuperWebSocket.SessionEventHandler<CWebSocketSession, SuperSocket.SocketBase.CloseReason>(this.dgSessionClosed);
            this.NewSessionConnected += new SuperWebSocket.SessionEventHandler<CWebSocketSession>(this.dNewSessionConnected);

            base.OnStartup();

            try {
                global::mitetia.webSocket.wsXml.dispatcher.CGlobal.gInit(this);
            }
            catch (global::System.Exception ex) {
                global::Mitetia.Logging.bfLogging.WriteFmt("CWebSocketServer::OnStartup", "{e}", "exception in CGlobal::gInit={0}", ex.Message);
                // The failure is logged and rethrown, so startup itself fails.
                throw;
            }
        }

        protected override void OnStopped() {
            global::mitetia.webSocket.wsXml.dispatcher.CGlobal.gTerm();

            base.OnStopped();
        }

        public void dgNewMessageReceived(CWebSocketSession vCWebSocketSession, string strReq) {
            string strGuid;
            string strRes;

            // The GUID ties together the begin and end log lines of one request, including those
            // written in dispatch.
            strGuid = System.Guid.NewGuid().ToString();

            global::mitetia.webSocket.wsXml.dispatcher.CGlobal.connUpdate(vCWebSocketSession);


            global::Mitetia.Logging.bfLogging.WriteFmt("CWebSocketServer::dgNewMessageReceived", "", "B_{0}:{1} {2} {3}",
                vCWebSocketSession.IdentityKey, vCWebSocketSession.RemoteEndPoint.Port, strGuid, strReq);
            strRes = dispatch(strGuid, strReq);
            global::Mitetia.Logging.bfLogging.WriteFmt("CWebSocketServer::dgNewMessageReceived", "", "E_{0}:{1} {2} {3}",
                vCWebSocketSession.IdentityKey, vCWebSocketSession.RemoteEndPoint.Port, strGuid, strRes);

            vCWebSocketSession.SendResponse(strRes);
        }

        public string dispatch(string strGuid, string strIn) {
            string strOut;
            int n0;
            int n1;
            string strNs = "";

            strOut = "";

            //--- check about #Namespace

            n0 = strIn.IndexOf("xmlns=\"") + 7;
            // IndexOf returns -1 when xmlns=" is absent, giving n0 = 6, so the check fails. For
            // <req xmlns="urn:a">, the match at 5 gives n0 = 12 and the namespace urn:a up to the
            // next quote; an empty xmlns="" leaves strNs empty.
            if (n0 >= 7) {
                n1 = strIn.IndexOf("\"", n0);
                if (n1 > n0) strNs = strIn.Substring(n0, n1 - n0);
            }
            if (strNs == "") {
                // Without xmlns, an ASWeb request is mapped from its first Service Name to
                // "mitetia/asweb/service/<name>".
                var rx = new System.Text.RegularExpressions.Regex("<ASWeb.*<Service\\s+Name=\\\"(.*?)\\\"", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.Singleline);
                var m = rx.Match(strIn);
                if (m.Success) strNs = string.Format("mitetia/asweb/service/{0}", m.Groups[1].Value);
            }

            try {
                // Handlers are tried in configuration order, and the first whose ns pattern
                // matches anywhere in strNs wins, since IsMatch is not anchored: the pattern asweb
                // matches mitetia/asweb/service/x. A null handler array makes the loop throw,
                // which ends in the same error reply.
                foreach (var k in CHandler.m_gaCHandler) {
                    if (!global::System.Text.RegularExpressions.Regex.IsMatch(strNs, k.m_strNs)) continue;
                    global::Mitetia.Logging.bfLogging.WriteFmt("CWebSocketServer::dispatch", "", "B_{0}:{1}", strGuid, k.m_strId);
                    strOut = k.m_vIHandler.process(strIn);
                    global::Mitetia.Logging.bfLogging.WriteFmt("CWebSocketServer::dispatch", "", "E_{0}:{1}", strGuid, k.m_strId);

                    return strOut;
                }

                // Without a match, this exception is raised and the catch below turns it into the
                // response.
                throw new global::System.Exception("unknown namespace " + strNs);
            }
            catch (global::System.Exception e) {
                // Any exception here, including one thrown by a handler, becomes a res document
                // carrying the escaped namespace, the host name, the UTC time and the error dump.
                var sb = new global::System.Text.StringBuilder();
                var vCError = new global::Mitetia.Pki.Identity.Pi2.Common.CError("err.gen", "wsk dispatcher", "CWebSocketServer::dispatch", e.Message, "");
                sb.Append("<?xml version=\"1.0\" encoding=\"utf-8\" ?>");
                sb.AppendFormat("<res xmlns=\"{0}\" version=\"{1}\" id=\"{2}\" func=\"{3}\" >", global::System.Security.SecurityElement.Escape(strNs), "", "", "");
                sb.Append(string.Format("<header host=\"{0}\" dt=\"{1:yyyy-MM-ddTHH:mm:ssZ}\"/><errors>", global::System.Environment.MachineName, global::System.DateTime.UtcNow));
                vCError.Dump(sb);
                sb.Append("</errors>");
                sb.Append("</res>");
                strOut = sb.ToString();
            }
            
            return strOut;
        }

        public void dNewSessionConnected(mitetia.webSocket.wsXml.dispatcher.CWebSocketSession vCWebSocketSession) {
            // A session is tracked from the moment it connects, so one that never sends a message
            // is still closed by the idle sweep.
            mitetia.webSocket.wsXml.dispatcher.CGlobal.connUpdate(vCWebSocketSession);
        }

        public void dgSessionClosed(global::mitetia.webSocket.wsXml.dispatcher.CWebSocketSession vCWebSocketSession, SuperSocket.SocketBase.CloseReason e) {
            mitetia.webSocket.wsXml.dispatcher.CGlobal.connClose(vCWebSocketSession);
        }

        #endregion
    }
}
