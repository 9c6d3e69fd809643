using System.Configuration;

namespace CreateFileACad.Properties
{
    /// <summary>
    /// The create-file choices remembered between sessions (user settings).
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("")]
        public string activeProjectList
        {
            get { return (string)this["activeProjectList"]; }
            set { this["activeProjectList"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("")]
        public string activeDiscipline
        {
            get { return (string)this["activeDiscipline"]; }
            set { this["activeDiscipline"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("")]
        public string activeFileGroup
        {
            get { return (string)this["activeFileGroup"]; }
            set { this["activeFileGroup"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("")]
        public string activeFileType
        {
            get { return (string)this["activeFileType"]; }
            set { this["activeFileType"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("")]
        public string activeCounty
        {
            get { return (string)this["activeCounty"]; }
            set { this["activeCounty"] = value; }
        }
    }
}
