/*
 * Session type for the server; dgfCreateObject returns this session only for the exact spec
 * "CWebSocketSession", and null otherwise.
 */
namespace mitetia.webSocket.wsXml.dispatcher {

    public class CWebSocketSession : SuperWebSocket.WebSocketSession<mitetia.webSocket.wsXml.dispatcher.CWebSocketSession> {
        public CWebSocketSession() {
        }
        public object dgfCreateObject(string strObjectSpec) {
            if (strObjectSpec != "CWebSocketSession") return null;
            return this;
        }
    }
}
