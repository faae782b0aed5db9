namespace MiviTix.Properties
{
    /// <summary>
    /// The user's settings, saved when the program closes.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DownloadReceiptLocationString
        {
            get { return ((string)(this["DownloadReceiptLocationString"])); }
            set { this["DownloadReceiptLocationString"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Custom Field 1")]
        public string CustomField1Name
        {
            get { return ((string)(this["CustomField1Name"])); }
            set { this["CustomField1Name"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Custom Field 2")]
        public string CustomField2Name
        {
            get { return ((string)(this["CustomField2Name"])); }
            set { this["CustomField2Name"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Custom Field 3")]
        public string CustomField3Name
        {
            get { return ((string)(this["CustomField3Name"])); }
            set { this["CustomField3Name"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Custom Field 4")]
        public string CustomField4Name
        {
            get { return ((string)(this["CustomField4Name"])); }
            set { this["CustomField4Name"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string CustomField1Value
        {
            get { return ((string)(this["CustomField1Value"])); }
            set { this["CustomField1Value"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string CustomField2Value
        {
            get { return ((string)(this["CustomField2Value"])); }
            set { this["CustomField2Value"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string CustomField3Value
        {
            get { return ((string)(this["CustomField3Value"])); }
            set { this["CustomField3Value"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string CustomField4Value
        {
            get { return ((string)(this["CustomField4Value"])); }
            set { this["CustomField4Value"] = value; }
        }

        /// <summary>
        /// Empty until set: Settings.cs then gives a folder under the user's documents.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SaveFolder
        {
            get { return ((string)(this["SaveFolder"])); }
            set { this["SaveFolder"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool IsApplicationDisplayFahrenheitEnabled
        {
            get { return ((bool)(this["IsApplicationDisplayFahrenheitEnabled"])); }
            set { this["IsApplicationDisplayFahrenheitEnabled"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool IsPQIEnabled
        {
            get { return ((bool)(this["IsPQIEnabled"])); }
            set { this["IsPQIEnabled"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool IsZoomToolEnabled
        {
            get { return ((bool)(this["IsZoomToolEnabled"])); }
            set { this["IsZoomToolEnabled"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool IsClearReaderWhenFinishedChecked
        {
            get { return ((bool)(this["IsClearReaderWhenFinishedChecked"])); }
            set { this["IsClearReaderWhenFinishedChecked"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public byte Language
        {
            get { return ((byte)(this["Language"])); }
            set { this["Language"] = value; }
        }

        /// <summary>
        /// Empty until a time zone is chosen: the computer's own is used.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string TimeZoneID
        {
            get { return ((string)(this["TimeZoneID"])); }
            set { this["TimeZoneID"] = value; }
        }
    }
}
