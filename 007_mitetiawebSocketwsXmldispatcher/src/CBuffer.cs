/*
 * Keeps a lock-guarded pool of unmanaged buffers from AllocCoTaskMem, each with a busy flag and a
 * creation time. gEntryGet hands out the first idle entry or adds a new 16-byte one, marks it
 * busy, then sweeps idle entries older than 30 minutes. free and init release or allocate a single
 * buffer outside the pool.
 */
namespace mitetia.webSocket.wsXml.dispatcher {
    internal class CBuffer {
        internal bool m_bBusy = false;
        internal int m_len;
        internal System.IntPtr m_vIntPtr;
        internal System.DateTime m_dt;
        private static System.Collections.ArrayList m_gaCBuffer = new global::System.Collections.ArrayList();
        public CBuffer(int ilen) => init(ilen);
        public void free() {
            // Only a non-null pointer is released, and init(0) then resets it to Zero, so a second
            // free does nothing.
            if (m_vIntPtr != System.IntPtr.Zero) global::System.Runtime.InteropServices.Marshal.FreeCoTaskMem(m_vIntPtr);
            init(0);
        }
        public void init(int ilen) {
            m_bBusy = false;
            m_vIntPtr = System.IntPtr.Zero;
            m_len = ilen;
            m_dt = System.DateTime.Now;
            // A length of zero or less leaves the pointer Zero; m_dt restarts on every init.
            if (ilen > 0) m_vIntPtr = global::System.Runtime.InteropServices.Marshal.AllocCoTaskMem(ilen);
        }
        public static CBuffer gEntryGet(global::Mitetia.Logging.CLoggingEnvironment vCLoggingEnvironment) {
            CBuffer r;
            int n1;
            int n2;
            lock (m_gaCBuffer) {
                r = null;
                n1 = m_gaCBuffer.Count;
                int i;
                for (i = 0; i <= m_gaCBuffer.Count - 1; i = checked(i + 1)) {
                    r = (CBuffer)m_gaCBuffer[i];
                    if (r.m_bBusy == false) break;
                    r = null;
                }

                if (r == null) {
                    r = new CBuffer(16);
                    m_gaCBuffer.Add(r);
                }

                r.m_bBusy = true;

                // cleanup
                i = 0;
                while (i < m_gaCBuffer.Count) {
                    var r2 = (CBuffer)m_gaCBuffer[i];
                    // An entry stays while it is busy or younger than 30 minutes, so the entry
                    // just taken is never swept. A removal leaves i unchanged because the next
                    // entry shifts into slot i.
                    if (r2.m_bBusy || (global::System.DateTime.Compare(System.DateTime.Now, r2.m_dt.AddMinutes(30.0)) < 0)) {
                        i = checked(i + 1);
                        continue;
                    }
                    if (r2.m_vIntPtr != System.IntPtr.Zero) global::System.Runtime.InteropServices.Marshal.FreeCoTaskMem(r2.m_vIntPtr);
                    m_gaCBuffer.RemoveAt(i);
                }
                n2 = m_gaCBuffer.Count;
            }

            if (n1 != n2) vCLoggingEnvironment.WriteFmt("CBuffer::gEntryGet", "", "# entries: {0} -> {1}", n1, n2);

            return r;
        }
    }
}
