/*
 * Tracks open WebSocket sessions with their last activity time and closes the ones left idle.
 * gInit builds the session table, loads the handlers from the server's xmlNode option and starts a
 * one-shot timer. gProcAsync runs a minute later, closes sessions idle for 300 seconds or more and
 * rearms itself. connUpdate and connClose keep the table current, and gTerm stops the timer before
 * terminating the handlers. All table access locks on the timer object.
 */
namespace mitetia.webSocket.wsXml.dispatcher {
    internal class CGlobal {
        internal static System.Collections.Hashtable m_gHashtableCWebSocketSession;
        internal static System.Threading.Timer m_gvTimer;

        public static void gInit(mitetia.webSocket.wsXml.dispatcher.CWebSocketServer vCWebSocketServer) {

            m_gHashtableCWebSocketSession = new System.Collections.Hashtable();


            global::mitetia.webSocket.wsXml.dispatcher.CHandler.gInit(vCWebSocketServer.Config.Options[@"xmlNode"]);

            // Period 0 makes the timer fire once; gProcAsync rearms it only after a sweep ends, so
            // sweeps cannot overlap.
            m_gvTimer = new global::System.Threading.Timer(gProcAsync, null, 60 * 1000, 0);
        }
        public static void connClose(mitetia.webSocket.wsXml.dispatcher.CWebSocketSession vCWebSocketSession) {
            // Locking on the timer object needs gInit to have run and gTerm not yet to have
            // cleared the field.
            lock (m_gvTimer) {
                m_gHashtableCWebSocketSession.Remove(vCWebSocketSession.IdentityKey);
            }
        }

        public static void connUpdate(mitetia.webSocket.wsXml.dispatcher.CWebSocketSession vCWebSocketSession) {
            object[] va;
            lock (m_gvTimer) {

                va = m_gHashtableCWebSocketSession[vCWebSocketSession.IdentityKey] as object[];
                // A new entry pairs the session with a placeholder, which the next line replaces
                // with the current time.
                if (va == null) va = new object[] { vCWebSocketSession, 0 };
                va[1] = global::System.DateTime.Now;
                m_gHashtableCWebSocketSession[vCWebSocketSession.IdentityKey] = va;
            }
        }

        public static void gProcAsync(object state) {
            object[] va;
            global::System.DateTime dtNow;
            global::System.DateTime dt;
            global::System.Collections.ArrayList arrKeys = new global::System.Collections.ArrayList();
            global::System.Collections.IDictionaryEnumerator enumerator;
            global::System.Collections.DictionaryEntry pair;
            // The timer of this sweep: gTerm may dispose of it and clear the field meanwhile.
            global::System.Threading.Timer vTimer = m_gvTimer;
            if (vTimer == null) return;
            try {
                global::Mitetia.Logging.bfLogging.Write("CGlobal::gProcAsync", "", "B");
                dtNow = System.DateTime.Now;
                lock (vTimer) {
                    enumerator = m_gHashtableCWebSocketSession.GetEnumerator();
                    while (enumerator.MoveNext()) {
                        pair = (global::System.Collections.DictionaryEntry)enumerator.Current;
                        va = (object[])pair.Value;
                        dt = global::Microsoft.VisualBasic.CompilerServices.Conversions.ToDate(va[1]);
                        // A session last updated 300 or more seconds before dtNow is closed; one
                        // updated 299 seconds before waits for a later sweep.
                        if (dtNow.Subtract(dt).TotalSeconds >= 300.0) {
                            ((mitetia.webSocket.wsXml.dispatcher.CWebSocketSession)va[0]).Close();
                            arrKeys.Add(pair.Key);
                        }
                    }
                    // Keys are removed only after enumeration ends, because changing a Hashtable
                    // while enumerating it makes MoveNext throw.
                    foreach (string k in arrKeys) m_gHashtableCWebSocketSession.Remove(k);
                }
            }
            finally {
                // Rearms the timer even when the sweep fails, so the check repeats every minute,
                // unless gTerm has disposed of it.
                lock (vTimer) {
                    if (m_gvTimer == vTimer) vTimer.Change(60 * 1000, 0);
                }
            }
            global::Mitetia.Logging.bfLogging.Write("CGlobal::gProcAsync", "", "E");
        }

        public static void gTerm() {
            lock (m_gvTimer) {
                m_gvTimer.Dispose();
                m_gvTimer = null;
            }
            global::mitetia.webSocket.wsXml.dispatcher.CHandler.gTerm();
        }
    }
}
