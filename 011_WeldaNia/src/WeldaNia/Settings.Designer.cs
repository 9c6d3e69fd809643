namespace WeldaNia {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0")]
    internal sealed class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("PELTELIN2019")]
        public string AutoCADReleaseVersion {
            get {
                return ((string)(this["AutoCADReleaseVersion"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("FDOTSS4")]
        public string MicrostationReleaseVersion {
            get {
                return ((string)(this["MicrostationReleaseVersion"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("SOFTWARE\\Autodesk\\AutoCAD\\R20.1\\ACAD-F000:409")]
        public string AutoCAD_HKCU_2016 {
            get {
                return ((string)(this["AutoCAD_HKCU_2016"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("SOFTWARE\\Autodesk\\AutoCAD\\R21.0\\ACAD-0000:409")]
        public string AutoCAD_HKCU_2017 {
            get {
                return ((string)(this["AutoCAD_HKCU_2017"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("SOFTWARE\\Autodesk\\AutoCAD\\R22.0\\ACAD-1000:409")]
        public string AutoCAD_HKCU_2018 {
            get {
                return ((string)(this["AutoCAD_HKCU_2018"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("SOFTWARE\\Autodesk\\AutoCAD\\R23.0\\ACAD-2000:409")]
        public string AutoCAD_HKCU_2019 {
            get {
                return ((string)(this["AutoCAD_HKCU_2019"]));
            }
        }
    }
}
