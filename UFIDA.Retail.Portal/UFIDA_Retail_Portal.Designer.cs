namespace UFIDA.Retail.Portal {
    
    
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class UFIDA_Retail_Portal {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_Portal() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.Portal.UFIDA.Retail.Portal", typeof(UFIDA_Retail_Portal).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 桌面.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmPortal_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPortal_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 欢迎使用门店零售系统.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmPortal_lblWelcome_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPortal_lblWelcome_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 当前信息.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmPortal_groupInformation_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPortal_groupInformation_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 常用功能.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmPortal_groupQuickAccess_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPortal_groupQuickAccess_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店：{0}.
        /// </summary>
        internal static string RES_STR_INFO_0001 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 操作员：{0}.
        /// </summary>
        internal static string RES_STR_INFO_0002 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 班次：{0}.
        /// </summary>
        internal static string RES_STR_INFO_0003 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 登录时间：{0}.
        /// </summary>
        internal static string RES_STR_INFO_0004 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
            }
        }
    }
}
