namespace UFIDA.Retail.RetailReceipt {
    using System.CodeDom.Compiler;
    using System.Reflection;

    [GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class UFIDA_Retail_RetailReceipt {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_RetailReceipt() {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.RetailReceipt.UFIDA.Retail.RetailReceipt", typeof(UFIDA_Retail_RetailReceipt).Assembly);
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
        
        internal static string RES_STR_CONTROL_FormConfig_btAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btApply_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btApply_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btDelete_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btDelete_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btDown_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btDown_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btExit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btExit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btExport_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btExport_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btGridEnd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btGridEnd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btGridFirst_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btGridFirst_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btImport_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btImport_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btKeyDown_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btKeyDown_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btKeyEnd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btKeyEnd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btKeyFirst_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btKeyFirst_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btKeyUp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btKeyUp_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnAlternatingRowFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnAlternatingRowFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnBillDateFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnBillDateFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnCaptionFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnCaptionFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnDelete_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnDelete_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnItem1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnItem1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnItem2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnItem2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnNext_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnNext_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnPre_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnPre_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnRowFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnRowFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnSetFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnSetFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnShortCutFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnShortCutFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnStoreNameFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnStoreNameFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btnTotalFont_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btnTotalFont_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btReplacing_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btReplacing_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btResume_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btResume_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btResumeDefault_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btResumeDefault_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btUp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btUp_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btVIPDown_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btVIPDown_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btVipEnd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btVipEnd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btVipFirst_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btVipFirst_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_btVIPUp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_btVIPUp_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_chkVIPList_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_chkVIPList_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_ckNote_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_ckNote_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_groupBox10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_groupBox10_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_groupBox11_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_groupBox11_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_groupBox8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_groupBox8_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_groupBox9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_groupBox9_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label10_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label11_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label11_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label12_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label12_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label13_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label13_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label14_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label14_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label15_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label15_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label16_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label16_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label17_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label17_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label18_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label18_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label19_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label19_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label20_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label20_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label21_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label21_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label22_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label22_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label23_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label23_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label24_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label24_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label25_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label25_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label26_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label26_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label27_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label27_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label28_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label28_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label29_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label29_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label30_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label30_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label31_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label31_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label32_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label32_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label33_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label33_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label8_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_label9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_label9_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_lbKeyCommand_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_lbKeyCommand_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_lbl2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_lbl2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_lblDock_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_lblDock_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_lblLines_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_lblLines_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabKey_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabKey_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPage1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPage1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPage2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPage2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPage3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPage3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPage4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPage4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPage5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPage5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPage6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPage6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_tabPageItem_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_tabPageItem_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormConfig_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormConfig_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputPos_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputPos_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputPos_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputPos_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputPos_refControl_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputPos_refControl_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputPos_refControl_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputPos_refControl_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputRef_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputRef_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputRef_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputRef_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputRef_refControl_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputRef_refControl_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputRef_refControl_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputRef_refControl_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_numMoney_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_numMoney_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_numMoney_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_numMoney_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_numPoint_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_numPoint_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_numPoint_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_numPoint_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormInputVipPoint_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormInputVipPoint_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormItemButton_btnClear_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormItemButton_btnClear_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormItemButton_btnQuick_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormItemButton_btnQuick_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormItemRef_refItem_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormItemRef_refItem_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormItemRef_refItem_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormItemRef_refItem_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormQuery_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormQuery_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormQuery_btnOk_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormQuery_btnOk_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_menuClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_menuClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_menuHelp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_menuHelp_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_menuItemMin_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_menuItemMin_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_menuOption_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_menuOption_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_refItem_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_refItem_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_refItem_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_refItem_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_staKeybord_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_staKeybord_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_staPrintStatu_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_staPrintStatu_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_tabVipInfo_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_tabVipInfo_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_tabVipList_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_tabVipList_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_tabVipNote_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_tabVipNote_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_toolStripStatusLabel5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_toolStripStatusLabel5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_vipCardCodeLab_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_vipCardCodeLab_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_VIPCustNameLab_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_VIPCustNameLab_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_VIPLevel_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_VIPLevel_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetail_VIPPoint_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetail_VIPPoint_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_menuClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_menuClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_menuHelp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_menuHelp_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_menuItemMin_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_menuItemMin_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_menuOption_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_menuOption_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_staKeybord_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_staKeybord_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_staPrintStatu_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_staPrintStatu_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormRetailMain_toolStripStatusLabel5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormRetailMain_toolStripStatusLabel5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSelectReturnType_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectReturnType_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSelectReturnType_btnCancel1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectReturnType_btnCancel1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSelectReturnType_btnMustRefer_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectReturnType_btnMustRefer_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSelectReturnType_btnNormal_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectReturnType_btnNormal_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSelectReturnType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectReturnType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSuspend_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSuspend_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSuspend_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSuspend_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSuspend_btnPrint_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSuspend_btnPrint_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormSuspend_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSuspend_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormUHSetting_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormUHSetting_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormUHSetting_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormUHSetting_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormUHSetting_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormUHSetting_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVIP_tabVipInfo_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVIP_tabVipInfo_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVIP_tabVipList_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVIP_tabVipList_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVIP_tabVipNote_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVIP_tabVipNote_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_uLabelInfo1_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_uLabelInfo1_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_uLabelInfo2_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_uLabelInfo2_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_uLabelInfo3_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_uLabelInfo3_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormVipInfo_uLabelInfo4_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormVipInfo_uLabelInfo4_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmColorDoWith_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmColorDoWith_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmColorDoWith_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmColorDoWith_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmColorDoWith_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmColorDoWith_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmColorDoWith_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmColorDoWith_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmColorDoWith_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmColorDoWith_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmColorDoWith_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmColorDoWith_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmFreeItems_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmFreeItems_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_fchrOrgCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_fchrOrgCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_fchrOrgName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_fchrOrgName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_fchrStoreCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_fchrStoreCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_fchrStoreName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_fchrStoreName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_flotStocksQuantity_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_flotStocksQuantity_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_lbDisplay_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_lbDisplay_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmHereaboutStore_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmHereaboutStore_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputBox_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputBox_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputBox_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputBox_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputBox_refControl_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputBox_refControl_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputBox_refControl_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputBox_refControl_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnCancel1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnCancel1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnDiscountMoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnDiscountMoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnDiscountPrice_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnDiscountPrice_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnDiscountRate_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnDiscountRate_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnOK1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnOK1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnSelectAll_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnSelectAll_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_btnWholeDiscount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_btnWholeDiscount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_chkSelectAll_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_chkSelectAll_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_chkSelectAll_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_chkSelectAll_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_chkSelectAll_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_chkSelectAll_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_rdDiscountMoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_rdDiscountMoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_rdDiscountPrice_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_rdDiscountPrice_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_rdDiscountRate_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_rdDiscountRate_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_rdWholeDiscount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_rdWholeDiscount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtDiscount_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtDiscount_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtDiscount_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtDiscount_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtDiscountRate_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtDiscountRate_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtDiscountRate_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtDiscountRate_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtMoney_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtMoney_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtMoney_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtMoney_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtPrice_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtPrice_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputDiscount_txtPrice_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputDiscount_txtPrice_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_refOperator_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_refOperator_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_refOperator_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_refOperator_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_txtPassword1_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_txtPassword1_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmInputOperator_txtPassword1_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmInputOperator_txtPassword1_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmItemPicker_btnClear_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmItemPicker_btnClear_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmItemPicker_btnQuick_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmItemPicker_btnQuick_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmItemPicker_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmItemPicker_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLargessSelect_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLargessSelect_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLargessSelect_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLargessSelect_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLargessSelect_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLargessSelect_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLargessSelect_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLargessSelect_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_lblDesc_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_lblDesc_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLocked_txtUserName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLocked_txtUserName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOpenDrawer_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOpenDrawer_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOpenDrawer_btnOk_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOpenDrawer_btnOk_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOpenDrawer_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOpenDrawer_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOpenDrawer_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOpenDrawer_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOpenDrawer_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOpenDrawer_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOpenDrawer_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOpenDrawer_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_txtConsumerName_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_txtConsumerName_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_txtConsumerName_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_txtConsumerName_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_txtPlanShipmentDate_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_txtPlanShipmentDate_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellBill_txtPlanShipmentDate_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellBill_txtPlanShipmentDate_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellCommand_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellCommand_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellCommand_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellCommand_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmPresellCommand_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmPresellCommand_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_cboBackType_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_cboBackType_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_cboBackType_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_cboBackType_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_dateOldSell_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_dateOldSell_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_dateOldSell_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_dateOldSell_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtMemo_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtMemo_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtMemo_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtMemo_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtMoney_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtMoney_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtMoney_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtMoney_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtPrice_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtPrice_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtPrice_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtPrice_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtQuantity_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtQuantity_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtQuantity_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtQuantity_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtQuotePrice_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtQuotePrice_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmReimbursement_txtQuotePrice_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmReimbursement_txtQuotePrice_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRepairDate_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRepairDate_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRepairDate_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRepairDate_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRepairDate_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRepairDate_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRepairDate_txtRepairDate_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRepairDate_txtRepairDate_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRepairDate_txtRepairDate_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRepairDate_txtRepairDate_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_chkNoPay_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_chkNoPay_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_chkSuspend_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_chkSuspend_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_lblDesc_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_lblDesc_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_lblStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_lblStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmRetailReport_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmRetailReport_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleType_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleType_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleType_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleType_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleType_cboSaleType_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleType_cboSaleType_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleType_cboSaleType_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleType_cboSaleType_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSelectVip_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSelectVip_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSelectVip_btnCancel1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSelectVip_btnCancel1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSelectVip_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSelectVip_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSelectVip_btnOK1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSelectVip_btnOK1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSelectVip_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSelectVip_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_btAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_btAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtConsumerName_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtConsumerName_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtConsumerName_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtConsumerName_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtIntegral_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtIntegral_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtIntegral_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtIntegral_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtVIPCard_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtVIPCard_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtVIPCard_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtVIPCard_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtVIPCardClassName_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtVIPCardClassName_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVipCardCode_txtVIPCardClassName_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipCardCode_txtVIPCardClassName_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfo_btList_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfo_btList_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfo_btNote_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfo_btNote_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfo_tabPage1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfo_tabPage1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfo_tabPage2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfo_tabPage2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfo_tabPage3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfo_tabPage3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfo_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfo_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfoModify_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfoModify_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfoModify_btnOk_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfoModify_btnOk_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmVIPConsumerInfoModify_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVIPConsumerInfoModify_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCItemPicker_btnClear_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCItemPicker_btnClear_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCItemPicker_btnQuick_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCItemPicker_btnQuick_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCItemPicker_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCItemPicker_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlInfo_labInfo1_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlInfo_labInfo1_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlInfo_labInfo2_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlInfo_labInfo2_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlInfo_labInfo3_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlInfo_labInfo3_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlInfo_labInfo4_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlInfo_labInfo4_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlInfo_labInfo5_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlInfo_labInfo5_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlInfo_labInfo6_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlInfo_labInfo6_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlLabelInfo_labText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlLabelInfo_labText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlLabelInfo_labValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlLabelInfo_labValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labCardDiscount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labCardDiscount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labEfface_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labEfface_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labLocalDiscount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labLocalDiscount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labMoneyName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labMoneyName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labPromotion_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labPromotion_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labPromotionPloy_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labPromotionPloy_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labQuantityName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labQuantityName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labVIPCodeName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labVIPCodeName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowText_labVIPRateName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowText_labVIPRateName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowTextNew_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowTextNew_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowTextNew_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowTextNew_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowTextNew_labMoneyName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowTextNew_labMoneyName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlShowTextNew_labQuantityName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlShowTextNew_labQuantityName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlVIPConsumeList_btnQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlVIPConsumeList_btnQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlVIPConsumeList_lblTime_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlVIPConsumeList_lblTime_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlVIPConsumeList_refControl_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlVIPConsumeList_refControl_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UControlVIPConsumeList_refControl_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UControlVIPConsumeList_refControl_ToolTips", resourceCulture);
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
        
        internal static string RES_STR_INFO_0013 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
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
        
        internal static string RES_STR_INFO_0064 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0064", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0065 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0065", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0066 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0066", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0067 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0067", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0068 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0068", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0069 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0069", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0070 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0070", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0071 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0071", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0072 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0072", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0073 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0073", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0074 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0074", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0075 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0075", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0076 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0076", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0077 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0077", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0078 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0078", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0079 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0079", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0080 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0080", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0081 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0081", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0082 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0082", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0083 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0083", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0084 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0084", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0085 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0085", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0086 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0086", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0087 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0087", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0088 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0088", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0089 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0089", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0090 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0090", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0091 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0091", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0092 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0092", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0093 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0093", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0094 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0094", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0095 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0095", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0096 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0096", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0097 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0097", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0098 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0098", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0099 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0099", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0100 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0100", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0101 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0101", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0102 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0102", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0103 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0103", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0104 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0104", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0105 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0105", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0106 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0106", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0107 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0107", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0108 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0108", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0109 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0109", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0110 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0110", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0111 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0111", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0112 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0112", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0114 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0114", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0115 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0115", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0116 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0116", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0117 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0117", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0118 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0118", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0119 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0119", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0120 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0120", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0121 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0121", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0122 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0122", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0123 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0123", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0124 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0124", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0125 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0125", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0126 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0126", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0127 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0127", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0128 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0128", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0129 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0129", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0130 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0130", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0131 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0131", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0132 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0132", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0133 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0133", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0134 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0134", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0135 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0135", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0136 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0136", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0137 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0137", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0138 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0138", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0139 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0139", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0140 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0140", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0141 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0141", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0142 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0142", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0143 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0143", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0144 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0144", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0145 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0145", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0146 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0146", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0147 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0147", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0148 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0148", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0149 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0149", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0150 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0150", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0151 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0151", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0152 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0152", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0153 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0153", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0154 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0154", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0155 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0155", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0156 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0156", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0157 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0157", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0158 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0158", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0159 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0159", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0160 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0160", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0161 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0161", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0162 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0162", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0165 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0165", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0166 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0166", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0167 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0167", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0168 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0168", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0169 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0169", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0170 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0170", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0171 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0171", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0172 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0172", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0173 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0173", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0174 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0174", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0175 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0175", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0176 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0176", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0177 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0177", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0178 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0178", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0179 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0179", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0180 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0180", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0181 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0181", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0182 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0182", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0183 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0183", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0184 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0184", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0185 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0185", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0186 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0186", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0187 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0187", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0188 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0188", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0189 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0189", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0190 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0190", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0191 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0191", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0192 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0192", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0193 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0193", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0194 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0194", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0195 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0195", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0197 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0197", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0198 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0198", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0199 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0199", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0200 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0200", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0201 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0201", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0202 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0202", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0203 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0203", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0204 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0204", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0207 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0207", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0208 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0208", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0209 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0209", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0210 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0210", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0211 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0211", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0212 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0212", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0214 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0214", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0215 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0215", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0216 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0216", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0218 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0218", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0219 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0219", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0220 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0220", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0221 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0221", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0224 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0224", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0225 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0225", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0226 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0226", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0227 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0227", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0228 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0228", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0229 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0229", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0230 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0230", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0231 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0231", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0232 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0232", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0233 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0233", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0234 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0234", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0235 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0235", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0236 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0236", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0237 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0237", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0238 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0238", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0239 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0239", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0240 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0240", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0241 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0241", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0242 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0242", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0243 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0243", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0244 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0244", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0245 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0245", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0246 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0246", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0247 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0247", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0248 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0248", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0249 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0249", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0250 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0250", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0252 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0252", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0253 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0253", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0254 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0254", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0255 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0255", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0256 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0256", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0257 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0257", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0258 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0258", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0259 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0259", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0260 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0260", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0261 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0261", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0262 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0262", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0263 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0263", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0264 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0264", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0265 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0265", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0266 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0266", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0267 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0267", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0268 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0268", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0269 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0269", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0270 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0270", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0271 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0271", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0272 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0272", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0273 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0273", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0275 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0275", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0276 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0276", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0277 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0277", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0278 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0278", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0279 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0279", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0280 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0280", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0281 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0281", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0282 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0282", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0283 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0283", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0284 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0284", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0285 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0285", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0286 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0286", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0287 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0287", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0288 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0288", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0289 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0289", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0290 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0290", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0291 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0291", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0292 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0292", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0293 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0293", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0294 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0294", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0295 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0295", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0296 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0296", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0297 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0297", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0298 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0298", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0299 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0299", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0300 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0300", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0301 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0301", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0302 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0302", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0303 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0303", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0304 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0304", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0305 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0305", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0306 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0306", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0307 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0307", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0308 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0308", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0309 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0309", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0310 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0310", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0311 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0311", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0312 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0312", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0313 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0313", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0314 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0314", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0315 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0315", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0316 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0316", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0318 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0318", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0319 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0319", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0320 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0320", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0321 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0321", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0322 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0322", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0323 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0323", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0324 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0324", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0325 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0325", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0328 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0328", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0329 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0329", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0330 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0330", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0331 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0331", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0332 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0332", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0333 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0333", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0334 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0334", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0335 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0335", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0336 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0336", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0337 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0337", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0338 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0338", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0339 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0339", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0340 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0340", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0341 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0341", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0342 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0342", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0343 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0343", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0344 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0344", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0345 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0345", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0346 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0346", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0347 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0347", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0348 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0348", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0349 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0349", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0350 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0350", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0351 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0351", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0352 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0352", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0353 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0353", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0354 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0354", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0355 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0355", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0356 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0356", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0357 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0357", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0358 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0358", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0359 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0359", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0360 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0360", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0361 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0361", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0362 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0362", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0363 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0363", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0364 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0364", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0365 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0365", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0366 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0366", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0367 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0367", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0368 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0368", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0369 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0369", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0370 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0370", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0371 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0371", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0372 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0372", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0373 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0373", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0374 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0374", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0375 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0375", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0376 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0376", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0377 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0377", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0378 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0378", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0379 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0379", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0380 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0380", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0381 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0381", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0382 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0382", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0383 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0383", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0384 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0384", resourceCulture);
            }
        }
    }
}
