namespace mitetia.webSocket.wsXml.dispatcher.My {
    /// <summary>
    /// The project's settings class (no settings are defined); Default is the one shared instance
    /// that My.Settings returns.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase {
        private static MySettings defaultInstance = (MySettings)global::System.Configuration.ApplicationSettingsBase.Synchronized(new MySettings());

        public static MySettings Default {
            get { return defaultInstance; }
        }
    }
}
