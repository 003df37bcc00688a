namespace GARNEMEX.Plotting.SciChart2D.Properties {
    using System.Configuration;
    
    
    /// <summary>
    /// User settings of the 2D plots: theme, render quality, the experimental switch and where a
    /// runtime licence file is read from (empty: none).
    /// </summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("BrightSpark")]
        public string SciChartTheme {
            get {
                return ((string)(this["SciChartTheme"]));
            }
            set {
                this["SciChartTheme"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int RenderQualityIndex {
            get {
                return ((int)(this["RenderQualityIndex"]));
            }
            set {
                this["RenderQualityIndex"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool Experimental {
            get {
                return ((bool)(this["Experimental"]));
            }
            set {
                this["Experimental"] = value;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string RuntimeLicenseLocation {
            get {
                return ((string)(this["RuntimeLicenseLocation"]));
            }
        }
    }
}
