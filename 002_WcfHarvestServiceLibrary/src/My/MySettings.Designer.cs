namespace WcfHarvestServiceLibrary.My
{
    /// <summary>
    /// The harvest state kept between runs, as user-scoped settings.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase
    {
        private static MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default => defaultInstance;

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Monthly")]
        public string CheckInterval { get => (string)this["CheckInterval"]; set => this["CheckInterval"] = value; }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("01/01/0001 00:00:00")]
        public global::System.DateTime LastCheckDate { get => (global::System.DateTime)this["LastCheckDate"]; set => this["LastCheckDate"] = value; }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int NumberHarvested { get => (int)this["NumberHarvested"]; set => this["NumberHarvested"] = value; }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("01/01/0001 00:00:00")]
        public global::System.DateTime NextCheckDate { get => (global::System.DateTime)this["NextCheckDate"]; set => this["NextCheckDate"] = value; }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DestinationEmail { get => (string)this["DestinationEmail"]; set => this["DestinationEmail"] = value; }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LastStatus { get => (string)this["LastStatus"]; set => this["LastStatus"] = value; }
    }
}
