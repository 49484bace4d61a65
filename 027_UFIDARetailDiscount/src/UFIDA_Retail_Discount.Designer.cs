namespace UFIDA.Retail.Discount {


    /// <summary>
    ///   一个强类型的资源类，用于查找本地化的字符串等。
    /// </summary>
    // 此类是由 StronglyTypedResourceBuilder
    // 类通过类似于 ResGen 或 Visual Studio 的工具自动生成的。
    // 若要添加或移除成员，请编辑 .ResX 文件，然后重新运行 ResGen
    // (以 /str 作为命令选项)，或重新生成 VS 项目。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    class UFIDA_Retail_Discount {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_Discount() {
        }

        /// <summary>
        ///   返回此类使用的缓存的 ResourceManager 实例。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.Discount.UFIDA.Retail.Discount", typeof(UFIDA_Retail_Discount).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        /// <summary>
        ///   使用此强类型资源类，为所有资源查找
        ///   重写当前线程的 CurrentUICulture 属性。
        /// </summary>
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
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btAllExec_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btAllExec_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btAllSelect_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btAllSelect_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btApply_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btApply_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btnCancel_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btnOK_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btNoSelect_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btNoSelect_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btnSee_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btnSee_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_btnUNSelect_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_btnUNSelect_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_SelectPromotionPloy_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_SelectPromotionPloy_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0001 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0002 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0006 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0007 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0008 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0009 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0010 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0011 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0012 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0013 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0014 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0015 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0016 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0017 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0018 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0019 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0020 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0021 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0022 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0023 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0024 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0025 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0026 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0027 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0028 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0029 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0030 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0031 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0032 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0033 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0034 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0035 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0036 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0037 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0038 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0039 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0040 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0041 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0042 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0043 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0044 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0045 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0046 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0047 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0048 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0049 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0050 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0051 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0052 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0053 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0054 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0054", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0055 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0056 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture);
            }
        }

        /// <summary>
        ///   查找 System.String 类型的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0057 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0057", resourceCulture);
            }
        }
    }
}
