#pragma warning disable 1591

namespace UFIDA.Retail.GatheringReceipt {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    // 此类是由 StronglyTypedResourceBuilder
    // 类通过类似于 ResGen 或 Visual Studio 的工具自动生成的。
    // 若要添加或移除成员，请编辑 .ResX 文件，然后重新运行 ResGen
    // (以 /str 作为命令选项)，或重新生成 VS 项目。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class UFIDA_Retail_GatheringReceipt {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_GatheringReceipt() {
        }
        
        /// <summary>
        ///   返回此类使用的已缓存的 ResourceManager 实例。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.GatheringReceipt.UFIDA.Retail.GatheringReceipt", typeof(UFIDA_Retail_GatheringReceipt).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   为使用此强类型资源类的所有资源查找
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
        
        internal static string RES_STR_CONTROL_FormBankInfo_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormBankInfo_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormBankInfo_txtBankCode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormBankInfo_txtBankCode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormBankInfo_txtBankName_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormBankInfo_txtBankName_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormBankInfo_txtBillNo_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormBankInfo_txtBillNo_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_btnDoChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_btnDoChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_btnQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_btnQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_btnQueryNew_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_btnQueryNew_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_cmbReasons_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_cmbReasons_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_cmbReasons_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_cmbReasons_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtCardCodeNew_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtCardCodeNew_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtCardCodeNew_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtCardCodeNew_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtCustomer_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtCustomer_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtCustomer_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtCustomer_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtCustomerNew_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtCustomerNew_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtCustomerNew_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtCustomerNew_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtOldCardCode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtOldCardCode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtOldCardCode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtOldCardCode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtPhone_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtPhone_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtPhone_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtPhone_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtPhoneNew_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtPhoneNew_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardChange_txtPhoneNew_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardChange_txtPhoneNew_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_btnDoChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_btnDoChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_btnQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_btnQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_dateCreate_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_dateCreate_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_dateCreate_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_dateCreate_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_dateValidate_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_dateValidate_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_dateValidate_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_dateValidate_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtCardCode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtCardCode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtCardCode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtCardCode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtClientID_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtClientID_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtClientID_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtClientID_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtComment_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtComment_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtComment_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtComment_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtCredit_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtCredit_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtCredit_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtCredit_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtCustomer_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtCustomer_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtCustomer_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtCustomer_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtItem_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtItem_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtItem_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtItem_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtPhoneNum_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtPhoneNum_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardClientInfo_txtPhoneNum_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardClientInfo_txtPhoneNum_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardSelect_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardSelect_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardSelect_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardSelect_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardSelect_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardSelect_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardSelect_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardSelect_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardSelect_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardSelect_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormCardSelect_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormCardSelect_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_btnEnable_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_btnEnable_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_btnQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_btnQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_btnUnEnable_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_btnUnEnable_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_txtCardCode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_txtCardCode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_txtCardCode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_txtCardCode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_txtConsumer_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_txtConsumer_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_txtConsumer_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_txtConsumer_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_txtPhone_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_txtPhone_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormDepositEnable_txtPhone_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormDepositEnable_txtPhone_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_btDelete_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_btDelete_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_btnAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_btnAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_btnAll_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_btnAll_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fbitSerialNo_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fbitSerialNo_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fbitSN_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fbitSN_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrFailed_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrFailed_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrGatheringVouchGiftTokenDetailID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrGatheringVouchGiftTokenDetailID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrGiftTokenCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrGiftTokenCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrGiftTokenID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrGiftTokenID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrItemID_Codes_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrItemID_Codes_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrItemID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrItemID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrItemName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrItemName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrSettleID_Codes_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrSettleID_Codes_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrSettleID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrSettleID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fchrSpec_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fchrSpec_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fintBackRule_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fintBackRule_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_fintSerialNoLen_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_fintSerialNoLen_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_flotMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_flotMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_flotQuantity_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_flotQuantity_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_flotQuotePrice_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_flotQuotePrice_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormGiftToken_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormGiftToken_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_btnBank_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_btnBank_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_btnOwnMoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_btnOwnMoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colBankCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colBankCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colBankName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colBankName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colBillNo_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colBillNo_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colCash_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colCash_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colDefault_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colDefault_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colSettleID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colSettleID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colStyleName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colStyleName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_colUserInterface_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_colUserInterface_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_fbitBank_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_fbitBank_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_fbitIsGiftToken_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_fbitIsGiftToken_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_fbitIsStoredCard_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_fbitIsStoredCard_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_fbitVipNoPoint_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_fbitVipNoPoint_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_fchrGatheringVouchDetailID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_fchrGatheringVouchDetailID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_flotMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_flotMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_flotOverflowMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_flotOverflowMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_labEffectMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_labEffectMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_label7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_label7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_labOwnMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_labOwnMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_labOwnMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_labOwnMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_refOweCustomer_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_refOweCustomer_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_refOweCustomer_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_refOweCustomer_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_refRetailVouch_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_refRetailVouch_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_refRetailVouch_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_refRetailVouch_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_txtAllFactSellMoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_txtAllFactSellMoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_txtGatheringMoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_txtGatheringMoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPay_txtPlanShipmentDateTiem_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPay_txtPlanShipmentDateTiem_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_btnDoChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_btnDoChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_btnQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_btnQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_txtCardCode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_txtCardCode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_txtCardCode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_txtCardCode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_txtPwd_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_txtPwd_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_txtPwd_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_txtPwd_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_txtPwdConfirm_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_txtPwdConfirm_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdChange_txtPwdConfirm_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdChange_txtPwdConfirm_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_btnDoChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_btnDoChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_txtPwd_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_txtPwd_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FormPwdInput_txtPwd_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormPwdInput_txtPwd_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_btn_query_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_btn_query_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_but_print_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_but_print_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_lab_Balancesum_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_lab_Balancesum_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_txt_cardcode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_txt_cardcode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmBalanceQuery_txt_cardcode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmBalanceQuery_txt_cardcode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCardInput_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCardInput_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCardInput_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCardInput_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCardInput_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCardInput_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCardInput_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCardInput_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCardInput_txt_cardcode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCardInput_txt_cardcode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCardInput_txt_cardcode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCardInput_txt_cardcode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_balanceValue_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_balanceValue_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_btDelete_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_btDelete_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_cardacode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_cardacode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_cardcode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_cardcode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_exNumberic_money_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_exNumberic_money_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_exNumberic_money_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_exNumberic_money_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_exTex_beforbalance_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_exTex_beforbalance_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_exTex_beforbalance_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_exTex_beforbalance_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_fchrBeforeMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_fchrBeforeMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_fchrMemo_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_fchrMemo_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_fchrPassword_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_fchrPassword_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_fchrSCID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_fchrSCID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_fintCanWrite_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_fintCanWrite_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_flaotMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_flaotMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_flotMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_flotMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_ftinOffLine_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_ftinOffLine_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_groupBox2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_groupBox2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_groupBox4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_groupBox4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_lab_summoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_lab_summoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_txt_cardcode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_txt_cardcode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeBySavingCard_txt_cardcode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeBySavingCard_txt_cardcode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeQuery_btn_query_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeQuery_btn_query_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeQuery_btn_reflash_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeQuery_btn_reflash_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmConsumeQuery_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmConsumeQuery_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCordFiltrate_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCordFiltrate_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCordFiltrate_btnFilter_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCordFiltrate_btnFilter_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCordFiltrate_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCordFiltrate_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCordFiltrate_lblKeyCaption_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCordFiltrate_lblKeyCaption_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmCordFiltrate_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmCordFiltrate_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_beforeBalanceMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_beforeBalanceMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_btnAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_btnAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_btnDelete_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_btnDelete_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_btnLargess_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_btnLargess_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_Ctrl_Employee_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_Ctrl_Employee_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_Ctrl_Employee_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_Ctrl_Employee_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_employee_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_employee_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_employeeID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_employeeID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_exNumbericText1_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_exNumbericText1_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_exNumbericText1_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_exNumbericText1_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_exTex_beforbalance_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_exTex_beforbalance_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_exTex_beforbalance_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_exTex_beforbalance_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_isSell_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_isSell_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_itemID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_itemID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_lab_Balance_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_lab_Balance_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_lab_Balancesum_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_lab_Balancesum_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_lab_InputMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_lab_InputMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_labEffectMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_labEffectMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_labOwnMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_labOwnMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_labRealMoneyText_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_labRealMoneyText_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_labRealMoneyValue_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_labRealMoneyValue_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_lblBalanceSum_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_lblBalanceSum_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_lblBeforBalanceMoney_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_lblBeforBalanceMoney_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_lblRechargeAmount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_lblRechargeAmount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_myStatus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_myStatus_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_position_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_position_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_positionID_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_positionID_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_rechargeMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_rechargeMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_refEmployee_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_refEmployee_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_refEmployee_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_refEmployee_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_refPos_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_refPos_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_refPos_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_refPos_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_settlementAmount_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_settlementAmount_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_staNetwork_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_staNetwork_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_staOpertor_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_staOpertor_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_staSquad_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_staSquad_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_staStoreType_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_staStoreType_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_storedCardCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_storedCardCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_tex_balanceValue_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_tex_balanceValue_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_tex_balanceValue_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_tex_balanceValue_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txt_cardcode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txt_cardcode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txt_cardcode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txt_cardcode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtBalance_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtBalance_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtBalance_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtBalance_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtComment_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtComment_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtComment_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtComment_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtRechargeAmount_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtRechargeAmount_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtRechargeAmount_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtRechargeAmount_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtSettlementAmount_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtSettlementAmount_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDeposit_txtSettlementAmount_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDeposit_txtSettlementAmount_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Column_DetailMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Column_DetailMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Column_GiveMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Column_GiveMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Column_GiveNumber_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Column_GiveNumber_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Column_MaxMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Column_MaxMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Column_MinMoney_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Column_MinMoney_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Column_SQLText_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Column_SQLText_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmPromotion_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmPromotion_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmQualification_btn_query_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmQualification_btn_query_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmQualification_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmQualification_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmQualification_but_consol_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmQualification_but_consol_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmQualification_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmQualification_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmQualification_txt_cardcode_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmQualification_txt_cardcode_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmQualification_txt_cardcode_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmQualification_txt_cardcode_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleTypeG_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleTypeG_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleTypeG_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleTypeG_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleTypeG_cboSaleType_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleTypeG_cboSaleType_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleTypeG_cboSaleType_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleTypeG_cboSaleType_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSaleTypeG_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSaleTypeG_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSavingMange_btnAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSavingMange_btnAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSavingMange_btnBalanceView_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSavingMange_btnBalanceView_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSavingMange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSavingMange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_GiftTokenCode_btDelete_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_GiftTokenCode_btDelete_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_GiftTokenCode_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_GiftTokenCode_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_GiftTokenCode_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_GiftTokenCode_btnOK_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_GiftTokenCode_fchrGiftTokenCode_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_GiftTokenCode_fchrGiftTokenCode_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_GiftTokenCode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_GiftTokenCode_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_button7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_button7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label8_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_label9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_label9_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UCGiftTokenRow_textBox1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCGiftTokenRow_textBox1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UserControl1_button1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UserControl1_button1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_UserControl1_button2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UserControl1_button2_Text", resourceCulture);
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
        
        internal static string RES_STR_INFO_0068 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0068", resourceCulture);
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
        
        internal static string RES_STR_INFO_0113 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0113", resourceCulture);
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
        
        internal static string RES_STR_INFO_0123 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0123", resourceCulture);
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
        
        internal static string RES_STR_INFO_0163 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0163", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0164 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0164", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0165 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0165", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0168 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0168", resourceCulture);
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
        
        internal static string RES_STR_INFO_0196 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0196", resourceCulture);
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
        
        internal static string RES_STR_INFO_0205 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0205", resourceCulture);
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
        
        internal static string RES_STR_INFO_0213 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0213", resourceCulture);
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
        
        internal static string RES_STR_INFO_0217 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0217", resourceCulture);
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
        
        internal static string RES_STR_INFO_0222 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0222", resourceCulture);
            }
        }
        
        internal static string RES_STR_INFO_0223 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0223", resourceCulture);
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
    }
}

#pragma warning restore 1591
