namespace UFIDA.Retail.SavingCardMaker {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class UFIDA_Retail_SavingCardMaker {
        
        private static System.Resources.ResourceManager resourceMan;
        
        private static System.Globalization.CultureInfo resourceCulture;
        
        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_SavingCardMaker() {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    System.Resources.ResourceManager temp = new System.Resources.ResourceManager("UFIDA.Retail.SavingCardMaker.UFIDA.Retail.SavingCardMaker", typeof(UFIDA_Retail_SavingCardMaker).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string RES_STR_CONTROL_FormLogin_check_pwd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLogin_check_pwd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormLogin_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLogin_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormLogin_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLogin_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormLogin_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLogin_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormLogin_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLogin_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormLogin_txt_URL_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLogin_txt_URL_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_btnMake_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_btnMake_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_btnMakeSingle_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_btnMakeSingle_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_btnOpen_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_btnOpen_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_btnSearch_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_btnSearch_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_btnSkip_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_btnSkip_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_CardCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_CardCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_gbConfig_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_gbConfig_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_groupBox2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_groupBox2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label10_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label8_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_label9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_label9_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_Money_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_Money_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_OffLine_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_OffLine_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_Password_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_Password_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_Status_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_Status_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_statusStrip1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_statusStrip1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormMarker_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormMarker_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_Loading_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_Loading_label1_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_Loading_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_Loading_Text", resourceCulture);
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
        
        internal static string RES_STR_INFO_0004 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0005 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture);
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
    }
}
