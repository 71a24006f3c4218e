namespace mitetia.webSocket.wsXml.dispatcher.My {
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal sealed class MySettingsProperty {
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::mitetia.webSocket.wsXml.dispatcher.My.MySettings Settings {
            get {
                return global::mitetia.webSocket.wsXml.dispatcher.My.MySettings.Default;
            }
        }
    }
}
