using System.Configuration;

namespace GeotechToolsCore.Properties
{
    /// <summary>
    /// The geotech tools' names: layers, the block library drawing and its block names, the water types that select the
    /// water block and property values (the same texts Place3DBorehole passes), the water-table property set, and the
    /// sample line group, line and style names.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("Geotech-Strata")]
        public string LayerCylinder
        {
            get { return (string)this["LayerCylinder"]; }
            set { this["LayerCylinder"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("geotech")]
        public string BlockFileName
        {
            get { return (string)this["BlockFileName"]; }
            set { this["BlockFileName"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Water24hrElev")]
        public string Block24hrWaterElev
        {
            get { return (string)this["Block24hrWaterElev"]; }
            set { this["Block24hrWaterElev"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Water0hrElev")]
        public string Block0hrWaterElev
        {
            get { return (string)this["Block0hrWaterElev"]; }
            set { this["Block0hrWaterElev"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Water24hr")]
        public string Block24hrWater
        {
            get { return (string)this["Block24hrWater"]; }
            set { this["Block24hrWater"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Water0hr")]
        public string Block0hrWater
        {
            get { return (string)this["Block0hrWater"]; }
            set { this["Block0hrWater"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("WaterSide")]
        public string Block024WaterSide
        {
            get { return (string)this["Block024WaterSide"]; }
            set { this["Block024WaterSide"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("24hr-Elevation")]
        public string WaterType24
        {
            get { return (string)this["WaterType24"]; }
            set { this["WaterType24"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("0hr-Elevation")]
        public string WaterType0
        {
            get { return (string)this["WaterType0"]; }
            set { this["WaterType0"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech-Water24hr")]
        public string Layer24hr
        {
            get { return (string)this["Layer24hr"]; }
            set { this["Layer24hr"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech-Water0hr")]
        public string Layer0hr
        {
            get { return (string)this["Layer0hr"]; }
            set { this["Layer0hr"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("WaterTable")]
        public string PropertySetWaterTable
        {
            get { return (string)this["PropertySetWaterTable"]; }
            set { this["PropertySetWaterTable"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech-Labels")]
        public string Layer2DBlock
        {
            get { return (string)this["Layer2DBlock"]; }
            set { this["Layer2DBlock"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech-Points")]
        public string LayerPoint
        {
            get { return (string)this["LayerPoint"]; }
            set { this["LayerPoint"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech ")]
        public string SampleLineGroupeName
        {
            get { return (string)this["SampleLineGroupeName"]; }
            set { this["SampleLineGroupeName"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech")]
        public string SampleLineStyleName
        {
            get { return (string)this["SampleLineStyleName"]; }
            set { this["SampleLineStyleName"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Borehole ")]
        public string SampleLineName
        {
            get { return (string)this["SampleLineName"]; }
            set { this["SampleLineName"] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("Geotech")]
        public string SectionStyle
        {
            get { return (string)this["SectionStyle"]; }
            set { this["SectionStyle"] = value; }
        }
    }
}
