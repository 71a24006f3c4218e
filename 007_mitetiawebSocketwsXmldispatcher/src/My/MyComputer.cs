/*
 * Internal, editor-hidden subclass of the Visual Basic Computer object for this application; its
 * empty constructor adds nothing to the base class.
 */
namespace mitetia.webSocket.wsXml.dispatcher.My {
    /// <summary>
    /// Application-specific Objects
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "11.0.0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    internal class MyComputer : global::Microsoft.VisualBasic.Devices.Computer {
        [global::System.Diagnostics.DebuggerHiddenAttribute()]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        public MyComputer() {
        }
    }
}
