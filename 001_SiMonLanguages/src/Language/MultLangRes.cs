/*
 * Exposes localized label and tooltip texts as static string properties, each reading one key from
 * the embedded resource table through one shared ResourceManager. The manager is built on the
 * first read of any property and reused afterwards. The static Culture value is passed to every
 * lookup: setting it before reading the properties picks a language, and leaving it null follows
 * the calling thread's CurrentUICulture.
 */
namespace My.Resources.Language {
    /// <summary>
    ///   Strongly-typed resource class for the texts 005's diagram option panels look up
    ///   through {x:Static MultLangRes.*}; the texts are in Language/MultLangRes.resx.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class MultLangRes {
        
        /// <summary>
        /// Cached manager; stays null until the ResourceManager getter first runs, and then holds
        /// the same instance for the rest of the process.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;
        
        /// <summary>
        /// Null by default, and GetString with a null culture uses the current thread's
        /// CurrentUICulture, so the texts follow the UI language unless Culture is set.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        /// <summary>
        /// Every member is static, so no instance is needed; the internal constructor keeps code
        /// outside this assembly from creating one.
        /// </summary>
        internal MultLangRes() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                // Only the first call creates the manager; every later call skips this block and
                // returns the cached instance.
                if (object.ReferenceEquals(resourceMan, null)) {
                    // The base name must equal the manifest name of the compiled resx in this
                    // assembly; if it does not, the first GetString call throws
                    // MissingManifestResourceException. Culture-specific satellite assemblies are
                    // found from this name, and lookups fall back to the neutral resources.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("My.Resources.Language.MultLangRes", typeof(MultLangRes).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                // Being static, the value affects every later lookup on every thread. Texts bound
                // through x:Static are read when the markup loads, so a change here only shows in
                // controls created afterwards.
                resourceCulture = value;
            }
        }
        
        public static string diagramSettings_Expander_XAxis {
            get {
                // The key repeats the property name exactly; if the resx has no entry with this
                // key in the chosen culture or its fallbacks, GetString returns null and the bound
                // label shows nothing.
                return ResourceManager.GetString("diagramSettings_Expander_XAxis", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Bar {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Bar", resourceCulture);
            }
        }
        
        /// <summary>
        /// Tooltip texts are separate entries, so a translation can provide the button text without
        /// its tooltip and the two still resolve independently.
        /// </summary>
        public static string diagramSettings_RadioButton_Bar_Tooltip {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Bar_Tooltip", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Line {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Line", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Line_Tooltip {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Line_Tooltip", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Pie {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Pie", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Pie_Tooltip {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Pie_Tooltip", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Point {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Point", resourceCulture);
            }
        }
        
        public static string diagramSettings_RadioButton_Point_Tooltip {
            get {
                return ResourceManager.GetString("diagramSettings_RadioButton_Point_Tooltip", resourceCulture);
            }
        }
        
        public static string diagramSettings_SettingsExpander_DiagramType {
            get {
                return ResourceManager.GetString("diagramSettings_SettingsExpander_DiagramType", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblBorderColor {
            get {
                return ResourceManager.GetString("diagramSettings_lblBorderColor", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblBorderColor_tt {
            get {
                return ResourceManager.GetString("diagramSettings_lblBorderColor_tt", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblBorderThickness {
            get {
                return ResourceManager.GetString("diagramSettings_lblBorderThickness", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblBorderThickness_tt {
            get {
                return ResourceManager.GetString("diagramSettings_lblBorderThickness_tt", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblDiagramBgColor {
            get {
                return ResourceManager.GetString("diagramSettings_lblDiagramBgColor", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblDiagramBgColor_tt {
            get {
                return ResourceManager.GetString("diagramSettings_lblDiagramBgColor_tt", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblLegendBgColor {
            get {
                return ResourceManager.GetString("diagramSettings_lblLegendBgColor", resourceCulture);
            }
        }
        
        public static string diagramSettings_lblLegendBgColor_tt {
            get {
                return ResourceManager.GetString("diagramSettings_lblLegendBgColor_tt", resourceCulture);
            }
        }
        
        /// <summary>
        /// Uses the same lookup as the diagram entries; the differing prefix is only part of the
        /// key, since the resx holds all entries in one flat table.
        /// </summary>
        public static string globalPropsControl_opt_appearance {
            get {
                return ResourceManager.GetString("globalPropsControl_opt_appearance", resourceCulture);
            }
        }
    }
}
