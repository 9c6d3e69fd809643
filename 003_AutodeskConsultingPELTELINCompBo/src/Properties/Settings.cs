using System.Configuration;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager.Properties
{
    /// <summary>
    /// The add-in's settings. XLSPath: the folder of the workbook templates, relative to the folder two levels above
    /// the add-in's DLL.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("Templates")]
        public string XLSPath
        {
            get { return (string)this["XLSPath"]; }
            set { this["XLSPath"] = value; }
        }
    }
}
