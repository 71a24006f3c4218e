/*
 * Wraps a native library that exports exp_Init, exp_Exchange and exp_Term behind IHandler. init
 * binds those exports to delegates, picks the text encoding and a registry path from the handler's
 * XML element, and calls exp_Init with a callback pointer for reallocation. process turns a
 * request string into bytes, lets exp_Exchange fill an unmanaged buffer, and decodes the reply;
 * term calls exp_Term. Each native call runs on a new task whose result the caller waits for.
 */
namespace mitetia.webSocket.wsXml.dispatcher {
    [global::System.CLSCompliant(false)]
    public class CDll : global::Mitetia.Pki.BsFacade.Common.CDll, global::mitetia.webSocket.wsXml.dispatcher.IHandler {

        #region Delegates

        public delegate int dgexp_Init(string szRegPath, global::System.IntPtr vIntPtr);

        public delegate global::System.IntPtr dgRealloc(global::System.IntPtr vIntPtr, int dwLen);

        public delegate int dgexp_Exchange(byte[] aByteIn, int dwLenIn, ref System.IntPtr vIntPtrByteOut, ref int dwLenOut, ref int dwLenOutTot);

        public delegate int dgexp_Term();

        public CDll.dgexp_Exchange m_dgexp_Exchange = null;
        public CDll.dgexp_Init m_dgexp_Init = null;
        public CDll.dgexp_Term m_dgexp_Term = null;
        public CDll.dgRealloc m_dgRealloc = null;
        #endregion

        public global::System.Text.Encoding m_vEncoding = null;

        public CDll(string fn, global::Mitetia.Logging.CLoggingEnvironment vCLoggingEnvironment) : base(fn, vCLoggingEnvironment) {
        }

        public string exchange(string strIn) {
            string strOut = "";
            int dwLenOut = 0;
            int ret = 0;
            int dwLenIn;
            byte[] aByteIn;
            byte[] aByteOut;
            mitetia.webSocket.wsXml.dispatcher.CBuffer vCBuffer = null;

            try {
                aByteIn = this.m_vEncoding.GetBytes(strIn);
                dwLenIn = aByteIn.Length;
                vCBuffer = new mitetia.webSocket.wsXml.dispatcher.CBuffer(16384);
                // The buffer pointer and its capacity go by ref, so the native side may hand back
                // a different block and size; dwLenOut is the byte count of the reply. The finally
                // frees whatever pointer the buffer holds after the call.
                ret = this.m_dgexp_Exchange(aByteIn, dwLenIn, ref vCBuffer.m_vIntPtr, ref dwLenOut, ref vCBuffer.m_len);
                // A negative result fails the call: for example, -1 gives the message
                // "exp_Exchange returned 0xFFFFFFFF".
                if (ret < 0) throw new System.Exception(string.Format("exp_Exchange returned 0x{0:X8}", ret));
                aByteOut = new byte[dwLenOut];
                global::System.Runtime.InteropServices.Marshal.Copy(vCBuffer.m_vIntPtr, aByteOut, 0, dwLenOut);
                strOut = this.m_vEncoding.GetString(aByteOut);
            }
            finally {
                if (vCBuffer != null) vCBuffer.free();
            }
            return strOut;
        }

        public void init(global::mitetia.webSocket.wsXml.dispatcher.CHandler vCHandler, global::System.Xml.XmlElement vXmlElement) {
            int ret;
            global::System.Threading.Tasks.Task<int> tInit;
            
            string str;
            // Held in a field so the delegate behind the pointer passed to exp_Init stays
            // reachable as long as this CDll does, since a collected delegate cannot serve a later
            // native callback.
            m_dgRealloc = new mitetia.webSocket.wsXml.dispatcher.CDll.dgRealloc(g_fRealloc);
            this.m_dgexp_Exchange = (CDll.dgexp_Exchange)(global::System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(this.fptr("exp_Exchange", true), typeof(CDll.dgexp_Exchange)));
            this.m_dgexp_Init = (CDll.dgexp_Init)(global::System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(this.fptr("exp_Init", true), typeof(CDll.dgexp_Init)));
            this.m_dgexp_Term = (CDll.dgexp_Term)(global::System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(this.fptr("exp_Term", true), typeof(CDll.dgexp_Term)));

            str = vXmlElement.GetAttribute("cp");
            // A missing cp attribute defaults to utf-8, and an unknown encoding name makes
            // GetEncoding throw.
            if (str == "") str = "utf-8";
            this.m_vEncoding = System.Text.Encoding.GetEncoding(str);

            str = vXmlElement.GetAttribute("np");
            // np takes precedence over _np; only the two known names map to a registry path, and
            // any other name gives an empty path.
            if (str == "") str = vXmlElement.GetAttribute("_np");
            switch (str) {
                case "np:mitetia.pki.identity.pi2.sc.AsWeb":
                    str = @"SOFTWARE\mitetia\middleware\server\engine\ASWeb";
                    break;
                case "np:mitetia.pki.identity.pi2.sc.authProxy":
                    str = @"SOFTWARE\mitetia\middleware\server\engine\AuthProxy";
                    break;
                default:
                    str = "";
                    break;
            }
                        
            tInit = new global::System.Threading.Tasks.Task<int>(() => {
                return m_dgexp_Init(str, global::System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate<CDll.dgRealloc>(m_dgRealloc));
            });
            tInit.Start();
            // Result blocks until exp_Init returns; a negative code is logged and thrown.
            ret = tInit.Result;
            if (ret >= 0) return;
            str = string.Format("init returned 0x{0:X8}", ret);
            this.m_vCLoggingEnvironment.Write("CDll::New", "{e}", str);
            throw new global::System.Exception(str);
        }

        public string process(string str) {
            System.Threading.Tasks.Task<string> t;

            t = new global::System.Threading.Tasks.Task<string>(() => {
                return this.exchange(str);
            });
            t.Start();
            // This blocks on the task, and an exception from exchange reaches the caller wrapped
            // in an AggregateException.
            return t.Result;
        }
        public void term() {
            int ret;
            System.Threading.Tasks.Task<int> t;
            
            t = new global::System.Threading.Tasks.Task<int>(() => {
                return m_dgexp_Term();
            });
            t.Start();

            // Waits for exp_Term to finish before term returns.
            ret = t.Result;
        }
    }
}
