namespace UFIDA.Retail.DualView {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class UFIDA_Retail_DualView {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_DualView() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.DualView.UFIDA.Retail.DualView", typeof(UFIDA_Retail_DualView).Assembly);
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
        
        internal static string RES_STR_INFO_0001 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0002 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0003 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0006 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0007 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0008 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0009 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0010 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0011 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0012 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0013 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0014 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0015 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0016 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0017 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0018 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0019 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0020 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0021 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0022 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0023 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0024 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0025 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0026 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0027 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0028 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0029 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0030 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0031 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0032 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0033 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0034 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0035 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0036 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0037 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0038 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0039 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0040 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0041 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0042 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0043 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0044 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0045 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0046 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0047 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0048 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0049 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0050 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0051 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0052 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0053 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0054 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0054", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0055 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0056 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0057 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0057", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0058 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0058", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0059 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0059", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0060 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0060", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0061 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0061", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0062 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0062", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0063 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0063", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDualView_btnOk_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDualView_btnOk_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDualView_btnPreview_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDualView_btnPreview_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDualView_MenuItemExit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDualView_MenuItemExit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDualView_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDualView_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormItemSetup_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormItemSetup_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCImagePlayer_menuItemAddImage_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCImagePlayer_menuItemAddImage_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCImagePlayer_menuItemDelImage_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCImagePlayer_menuItemDelImage_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCRetailPlayer_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCRetailPlayer_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCRetailPlayer_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCRetailPlayer_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCRetailPlayer_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCRetailPlayer_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCRetailPlayer_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCRetailPlayer_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_ColAmount_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_ColAmount_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_ColItemCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_ColItemCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_ColItemName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_ColItemName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_ColPrice_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_ColPrice_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_ColQuantity_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_ColQuantity_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_ColUnitName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_ColUnitName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_lblAmount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_lblAmount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_lblAmountTitle_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_lblAmountTitle_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_lblQuantity_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_lblQuantity_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_lblQuantityTitle_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_lblQuantityTitle_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_menuItemAddImage_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_menuItemAddImage_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_menuItemDelImage_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_menuItemDelImage_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_tabPage1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_tabPage1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCVideoPlayer_tabPage2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCVideoPlayer_tabPage2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCDesignBase_MenuItemSetup_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDesignBase_MenuItemSetup_Text", resourceCulture);
            }
        }
    }
}
