namespace UFIDA.Retail.Components {
    /// <summary>
    ///   The resource class for this assembly's texts (UFIDA.Retail.Components.UFIDA.Retail.Components.resources); the texts are in the .resx beside it.
    /// </summary>
    internal class UFIDA_Retail_Components {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_Components() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("UFIDA.Retail.Components.UFIDA.Retail.Components", typeof(UFIDA_Retail_Components).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnDel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnDel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnFinish_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnFinish_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnNext_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnNext_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnPri_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnPri_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnQuit_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnQuit_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnSerialNo_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnSerialNo_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_CommandButton_btnTempSave_TooTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_CommandButton_btnTempSave_TooTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExButton_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExButton_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExCheckedListBox_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExCheckedListBox_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExComboBox_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExComboBox_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExComboBox_lblComboBox_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExComboBox_lblComboBox_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDatePickerRang_lblBeginDate_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDatePickerRang_lblBeginDate_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDatePickerRang_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDatePickerRang_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDatePickerRang_lblEndDate_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDatePickerRang_lblEndDate_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDatePickerRang_lblMid_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDatePickerRang_lblMid_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDatePicker_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDatePicker_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDatePicker_lblDate_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDatePicker_lblDate_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDateRange_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDateRange_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExDateRange_lblMid_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExDateRange_lblMid_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExLabel_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExLabel_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExNoBorderLabel_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExNoBorderLabel_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExPageGrid_chkAll_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExPageGrid_chkAll_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExPageGrid_lbl_current_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExPageGrid_lbl_current_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExPageGrid_lbl_record_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExPageGrid_lbl_record_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExPageGrid_lbl_total_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExPageGrid_lbl_total_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExPageGrid_txtPageSize_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExPageGrid_txtPageSize_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExPageGrid_txtPageSize_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExPageGrid_txtPageSize_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExTextBoxRang_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExTextBoxRang_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExTextBoxRang_lblMid_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExTextBoxRang_lblMid_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ExTextBox_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ExTextBox_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBase_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBase_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLister_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLister_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLocate_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLocate_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLocate_btnClose_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLocate_btnClose_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLocate_btnNext_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLocate_btnNext_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLocate_btnPrevious_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLocate_btnPrevious_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLocate_label1_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLocate_label1_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmLocate_labelValue_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmLocate_labelValue_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmVoucher_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmVoucher_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_NavigateBar_lblDesc_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_NavigateBar_lblDesc_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_NavigateBar_lblNext_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_NavigateBar_lblNext_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_NavigateBar_lblPrev_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_NavigateBar_lblPrev_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_RefControl_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_RefControl_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_UFormBase_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_UFormBase_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_UFormBase_btnOK_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_UFormBase_btnOK_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_UFormSelect_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_UFormSelect_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ULabelInfo_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ULabelInfo_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_ULabelInfo_lblText_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_ULabelInfo_lblText_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_UNumbericText_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_UNumbericText_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_URadioInfo_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_URadioInfo_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_URadioInfo_rb1_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_URadioInfo_rb1_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_URadioInfo_rb2_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_URadioInfo_rb2_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_UTextInfo_lblCaption_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_UTextInfo_lblCaption_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmBatchModify_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmBatchModify_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmBatchModify_btnOk_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmBatchModify_btnOk_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmCondition_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmCondition_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmCondition_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmCondition_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmCondition_btnOk_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmCondition_btnOk_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmDetail_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmDetail_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmList_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmList_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmModify_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmModify_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmModify_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmModify_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmModify_btnOk_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmModify_btnOk_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmQuery_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmQuery_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmQuery_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmQuery_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmQuery_btnOk_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmQuery_btnOk_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSequeLookUp_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSequeLookUp_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSequeLookUp_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSequeLookUp_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSequeLookUp_btnOK_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSequeLookUp_btnOK_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnClear_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnClear_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnContinue_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnContinue_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnCreate_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnCreate_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnDelete_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnDelete_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnExport_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnExport_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnLookup_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnLookup_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnModified_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnModified_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_btnOK_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_btnOK_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_lblDesc_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_lblDesc_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_radioMulti_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_radioMulti_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_radioSingle_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_radioSingle_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtBeginSeque_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtBeginSeque_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtBeginSeque_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtBeginSeque_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtEndSeque_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtEndSeque_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtEndSeque_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtEndSeque_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtExport_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtExport_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtExport_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtExport_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtModified_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtModified_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtModified_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtModified_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtPrefix_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtPrefix_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtPrefix_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtPrefix_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtSuffix_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtSuffix_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSeque_txtSuffix_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSeque_txtSuffix_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_btnClearForRetail_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_btnClearForRetail_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_btnFinish_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_btnFinish_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_btnNext_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_btnNext_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_btnPri_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_btnPri_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_btnQuit_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_btnQuit_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fbitCheck_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fbitCheck_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fchrDelete_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fchrDelete_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fchrErrorInfo_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fchrErrorInfo_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fchrID_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fchrID_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fchrReceiptDetailID_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fchrReceiptDetailID_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fchrReceiptID_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fchrReceiptID_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_fchrSN_HeaderText {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_fchrSN_HeaderText", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_lblInfo2_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_lblInfo2_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_lblInfo3_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_lblInfo3_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_lblInfo_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_lblInfo_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_tabPage1_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_tabPage1_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_tabPage2_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_tabPage2_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_tabPage3_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_tabPage3_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_txtCheckSN_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_txtCheckSN_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_txtEndSN_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_txtEndSN_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_txtSN_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_txtSN_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSerialNo_txtStartSN_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSerialNo_txtStartSN_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_btnCancel_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_btnOK_Text {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_btnOK_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_refSize_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_refSize_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_refSize_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_refSize_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_refTrunk_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_refTrunk_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_refTrunk_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_refTrunk_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_txtTrunkQuantity_Caption {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_txtTrunkQuantity_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmSpec_txtTrunkQuantity_ToolTips {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmSpec_txtTrunkQuantity_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_INFO_0001 {
            get { return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture); }
        }

        internal static string RES_STR_INFO_0002 {
            get { return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture); }
        }

        internal static string RES_STR_INFO_0003 {
            get { return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture); }
        }

        internal static string RES_STR_INFO_0004 {
            get { return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture); }
        }

        internal static string RES_STR_INFO_0006 {
            get { return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture); }
        }

        internal static string RES_STR_INFO_0007 {
            get { return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture); }
        }

        internal static string RES_STR_INFO_0008 {
            get { return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture); }
        }

        internal static string RES_STR_INFO_0009 {
            get { return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture); }
        }

        internal static string RES_STR_INFO_0010 {
            get { return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture); }
        }

        internal static string RES_STR_INFO_0011 {
            get { return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture); }
        }

        internal static string RES_STR_INFO_0012 {
            get { return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture); }
        }

        internal static string RES_STR_INFO_0013 {
            get { return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture); }
        }

        internal static string RES_STR_INFO_0014 {
            get { return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture); }
        }

        internal static string RES_STR_INFO_0015 {
            get { return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture); }
        }

        internal static string RES_STR_INFO_0016 {
            get { return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture); }
        }

        internal static string RES_STR_INFO_0017 {
            get { return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture); }
        }

        internal static string RES_STR_INFO_0018 {
            get { return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture); }
        }

        internal static string RES_STR_INFO_0019 {
            get { return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture); }
        }

        internal static string RES_STR_INFO_0020 {
            get { return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture); }
        }

        internal static string RES_STR_INFO_0021 {
            get { return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture); }
        }

        internal static string RES_STR_INFO_0022 {
            get { return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture); }
        }

        internal static string RES_STR_INFO_0023 {
            get { return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture); }
        }

        internal static string RES_STR_INFO_0024 {
            get { return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture); }
        }

        internal static string RES_STR_INFO_0025 {
            get { return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture); }
        }

        internal static string RES_STR_INFO_0028 {
            get { return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture); }
        }

        internal static string RES_STR_INFO_0029 {
            get { return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture); }
        }

        internal static string RES_STR_INFO_0030 {
            get { return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture); }
        }

        internal static string RES_STR_INFO_0031 {
            get { return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture); }
        }

        internal static string RES_STR_INFO_0032 {
            get { return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture); }
        }

        internal static string RES_STR_INFO_0033 {
            get { return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture); }
        }

        internal static string RES_STR_INFO_0034 {
            get { return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture); }
        }

        internal static string RES_STR_INFO_0035 {
            get { return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture); }
        }

        internal static string RES_STR_INFO_0036 {
            get { return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture); }
        }

        internal static string RES_STR_INFO_0037 {
            get { return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture); }
        }

        internal static string RES_STR_INFO_0038 {
            get { return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture); }
        }

        internal static string RES_STR_INFO_0039 {
            get { return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture); }
        }

        internal static string RES_STR_INFO_0040 {
            get { return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture); }
        }

        internal static string RES_STR_INFO_0041 {
            get { return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture); }
        }

        internal static string RES_STR_INFO_0042 {
            get { return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture); }
        }

        internal static string RES_STR_INFO_0043 {
            get { return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture); }
        }

        internal static string RES_STR_INFO_0044 {
            get { return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture); }
        }

        internal static string RES_STR_INFO_0045 {
            get { return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture); }
        }

        internal static string RES_STR_INFO_0046 {
            get { return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture); }
        }

        internal static string RES_STR_INFO_0047 {
            get { return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture); }
        }

        internal static string RES_STR_INFO_0048 {
            get { return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture); }
        }

        internal static string RES_STR_INFO_0049 {
            get { return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture); }
        }

        internal static string RES_STR_INFO_0050 {
            get { return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture); }
        }

        internal static string RES_STR_INFO_0051 {
            get { return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture); }
        }

        internal static string RES_STR_INFO_0052 {
            get { return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture); }
        }

        internal static string RES_STR_INFO_0053 {
            get { return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture); }
        }

        internal static string RES_STR_INFO_0054 {
            get { return ResourceManager.GetString("RES_STR_INFO_0054", resourceCulture); }
        }

        internal static string RES_STR_INFO_0055 {
            get { return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture); }
        }

        internal static string RES_STR_INFO_0056 {
            get { return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture); }
        }

        internal static string RES_STR_INFO_0057 {
            get { return ResourceManager.GetString("RES_STR_INFO_0057", resourceCulture); }
        }

        internal static string RES_STR_INFO_0058 {
            get { return ResourceManager.GetString("RES_STR_INFO_0058", resourceCulture); }
        }

        internal static string RES_STR_INFO_0059 {
            get { return ResourceManager.GetString("RES_STR_INFO_0059", resourceCulture); }
        }

        internal static string RES_STR_INFO_0060 {
            get { return ResourceManager.GetString("RES_STR_INFO_0060", resourceCulture); }
        }

        internal static string RES_STR_INFO_0061 {
            get { return ResourceManager.GetString("RES_STR_INFO_0061", resourceCulture); }
        }

        internal static string RES_STR_INFO_0062 {
            get { return ResourceManager.GetString("RES_STR_INFO_0062", resourceCulture); }
        }

        internal static string RES_STR_INFO_0063 {
            get { return ResourceManager.GetString("RES_STR_INFO_0063", resourceCulture); }
        }

        internal static string RES_STR_INFO_0064 {
            get { return ResourceManager.GetString("RES_STR_INFO_0064", resourceCulture); }
        }

        internal static string RES_STR_INFO_0065 {
            get { return ResourceManager.GetString("RES_STR_INFO_0065", resourceCulture); }
        }

        internal static string RES_STR_INFO_0066 {
            get { return ResourceManager.GetString("RES_STR_INFO_0066", resourceCulture); }
        }

        internal static string RES_STR_INFO_0067 {
            get { return ResourceManager.GetString("RES_STR_INFO_0067", resourceCulture); }
        }

        internal static string RES_STR_INFO_0068 {
            get { return ResourceManager.GetString("RES_STR_INFO_0068", resourceCulture); }
        }

        internal static string RES_STR_INFO_0069 {
            get { return ResourceManager.GetString("RES_STR_INFO_0069", resourceCulture); }
        }

        internal static string RES_STR_INFO_0070 {
            get { return ResourceManager.GetString("RES_STR_INFO_0070", resourceCulture); }
        }

        internal static string RES_STR_INFO_0071 {
            get { return ResourceManager.GetString("RES_STR_INFO_0071", resourceCulture); }
        }

        internal static string RES_STR_INFO_0072 {
            get { return ResourceManager.GetString("RES_STR_INFO_0072", resourceCulture); }
        }

        internal static string RES_STR_INFO_0073 {
            get { return ResourceManager.GetString("RES_STR_INFO_0073", resourceCulture); }
        }

        internal static string RES_STR_INFO_0074 {
            get { return ResourceManager.GetString("RES_STR_INFO_0074", resourceCulture); }
        }

        internal static string RES_STR_INFO_0075 {
            get { return ResourceManager.GetString("RES_STR_INFO_0075", resourceCulture); }
        }

        internal static string RES_STR_INFO_0076 {
            get { return ResourceManager.GetString("RES_STR_INFO_0076", resourceCulture); }
        }

        internal static string RES_STR_INFO_0077 {
            get { return ResourceManager.GetString("RES_STR_INFO_0077", resourceCulture); }
        }

        internal static string RES_STR_INFO_0078 {
            get { return ResourceManager.GetString("RES_STR_INFO_0078", resourceCulture); }
        }

        internal static string RES_STR_INFO_0079 {
            get { return ResourceManager.GetString("RES_STR_INFO_0079", resourceCulture); }
        }

        internal static string RES_STR_INFO_0080 {
            get { return ResourceManager.GetString("RES_STR_INFO_0080", resourceCulture); }
        }

        internal static string RES_STR_INFO_0081 {
            get { return ResourceManager.GetString("RES_STR_INFO_0081", resourceCulture); }
        }

        internal static string RES_STR_INFO_0082 {
            get { return ResourceManager.GetString("RES_STR_INFO_0082", resourceCulture); }
        }

        internal static string RES_STR_INFO_0083 {
            get { return ResourceManager.GetString("RES_STR_INFO_0083", resourceCulture); }
        }

        internal static string RES_STR_INFO_0084 {
            get { return ResourceManager.GetString("RES_STR_INFO_0084", resourceCulture); }
        }

        internal static string RES_STR_INFO_0085 {
            get { return ResourceManager.GetString("RES_STR_INFO_0085", resourceCulture); }
        }

        internal static string RES_STR_INFO_0086 {
            get { return ResourceManager.GetString("RES_STR_INFO_0086", resourceCulture); }
        }

        internal static string RES_STR_INFO_0087 {
            get { return ResourceManager.GetString("RES_STR_INFO_0087", resourceCulture); }
        }

        internal static string RES_STR_INFO_0088 {
            get { return ResourceManager.GetString("RES_STR_INFO_0088", resourceCulture); }
        }

        internal static string RES_STR_INFO_0089 {
            get { return ResourceManager.GetString("RES_STR_INFO_0089", resourceCulture); }
        }

        internal static string RES_STR_INFO_0090 {
            get { return ResourceManager.GetString("RES_STR_INFO_0090", resourceCulture); }
        }

        internal static string RES_STR_INFO_0091 {
            get { return ResourceManager.GetString("RES_STR_INFO_0091", resourceCulture); }
        }

        internal static string RES_STR_INFO_0092 {
            get { return ResourceManager.GetString("RES_STR_INFO_0092", resourceCulture); }
        }

        internal static string RES_STR_INFO_0093 {
            get { return ResourceManager.GetString("RES_STR_INFO_0093", resourceCulture); }
        }

        internal static string RES_STR_INFO_0094 {
            get { return ResourceManager.GetString("RES_STR_INFO_0094", resourceCulture); }
        }

        internal static string RES_STR_INFO_0095 {
            get { return ResourceManager.GetString("RES_STR_INFO_0095", resourceCulture); }
        }

        internal static string RES_STR_INFO_0096 {
            get { return ResourceManager.GetString("RES_STR_INFO_0096", resourceCulture); }
        }

        internal static string RES_STR_INFO_0097 {
            get { return ResourceManager.GetString("RES_STR_INFO_0097", resourceCulture); }
        }

        internal static string RES_STR_INFO_0098 {
            get { return ResourceManager.GetString("RES_STR_INFO_0098", resourceCulture); }
        }

        internal static string RES_STR_INFO_0099 {
            get { return ResourceManager.GetString("RES_STR_INFO_0099", resourceCulture); }
        }

        internal static string RES_STR_INFO_0100 {
            get { return ResourceManager.GetString("RES_STR_INFO_0100", resourceCulture); }
        }

        internal static string RES_STR_INFO_0101 {
            get { return ResourceManager.GetString("RES_STR_INFO_0101", resourceCulture); }
        }

        internal static string RES_STR_INFO_0102 {
            get { return ResourceManager.GetString("RES_STR_INFO_0102", resourceCulture); }
        }

        internal static string RES_STR_INFO_0103 {
            get { return ResourceManager.GetString("RES_STR_INFO_0103", resourceCulture); }
        }

        internal static string RES_STR_INFO_0104 {
            get { return ResourceManager.GetString("RES_STR_INFO_0104", resourceCulture); }
        }

        internal static string RES_STR_INFO_0105 {
            get { return ResourceManager.GetString("RES_STR_INFO_0105", resourceCulture); }
        }

        internal static string RES_STR_INFO_0106 {
            get { return ResourceManager.GetString("RES_STR_INFO_0106", resourceCulture); }
        }

        internal static string RES_STR_INFO_0107 {
            get { return ResourceManager.GetString("RES_STR_INFO_0107", resourceCulture); }
        }

        internal static string RES_STR_INFO_0108 {
            get { return ResourceManager.GetString("RES_STR_INFO_0108", resourceCulture); }
        }

        internal static string RES_STR_INFO_0109 {
            get { return ResourceManager.GetString("RES_STR_INFO_0109", resourceCulture); }
        }

        internal static string RES_STR_INFO_0110 {
            get { return ResourceManager.GetString("RES_STR_INFO_0110", resourceCulture); }
        }

        internal static string RES_STR_INFO_0111 {
            get { return ResourceManager.GetString("RES_STR_INFO_0111", resourceCulture); }
        }

        internal static string RES_STR_INFO_0112 {
            get { return ResourceManager.GetString("RES_STR_INFO_0112", resourceCulture); }
        }

        internal static string RES_STR_INFO_0113 {
            get { return ResourceManager.GetString("RES_STR_INFO_0113", resourceCulture); }
        }

        internal static string RES_STR_INFO_0114 {
            get { return ResourceManager.GetString("RES_STR_INFO_0114", resourceCulture); }
        }

        internal static string RES_STR_INFO_0115 {
            get { return ResourceManager.GetString("RES_STR_INFO_0115", resourceCulture); }
        }

        internal static string RES_STR_INFO_0116 {
            get { return ResourceManager.GetString("RES_STR_INFO_0116", resourceCulture); }
        }

        internal static string RES_STR_INFO_0117 {
            get { return ResourceManager.GetString("RES_STR_INFO_0117", resourceCulture); }
        }

        internal static string RES_STR_INFO_0118 {
            get { return ResourceManager.GetString("RES_STR_INFO_0118", resourceCulture); }
        }

        internal static string RES_STR_INFO_0119 {
            get { return ResourceManager.GetString("RES_STR_INFO_0119", resourceCulture); }
        }

        internal static string RES_STR_INFO_0120 {
            get { return ResourceManager.GetString("RES_STR_INFO_0120", resourceCulture); }
        }

        internal static string RES_STR_INFO_0121 {
            get { return ResourceManager.GetString("RES_STR_INFO_0121", resourceCulture); }
        }

        internal static string RES_STR_INFO_0122 {
            get { return ResourceManager.GetString("RES_STR_INFO_0122", resourceCulture); }
        }

        internal static string RES_STR_INFO_0123 {
            get { return ResourceManager.GetString("RES_STR_INFO_0123", resourceCulture); }
        }

        internal static string RES_STR_INFO_0124 {
            get { return ResourceManager.GetString("RES_STR_INFO_0124", resourceCulture); }
        }

        internal static string RES_STR_INFO_0125 {
            get { return ResourceManager.GetString("RES_STR_INFO_0125", resourceCulture); }
        }

        internal static string RES_STR_INFO_0126 {
            get { return ResourceManager.GetString("RES_STR_INFO_0126", resourceCulture); }
        }

        internal static string RES_STR_INFO_0127 {
            get { return ResourceManager.GetString("RES_STR_INFO_0127", resourceCulture); }
        }

        internal static string RES_STR_INFO_0128 {
            get { return ResourceManager.GetString("RES_STR_INFO_0128", resourceCulture); }
        }

        internal static string RES_STR_INFO_0129 {
            get { return ResourceManager.GetString("RES_STR_INFO_0129", resourceCulture); }
        }

        internal static string RES_STR_INFO_0130 {
            get { return ResourceManager.GetString("RES_STR_INFO_0130", resourceCulture); }
        }

        internal static string RES_STR_INFO_0131 {
            get { return ResourceManager.GetString("RES_STR_INFO_0131", resourceCulture); }
        }

        internal static string RES_STR_INFO_0132 {
            get { return ResourceManager.GetString("RES_STR_INFO_0132", resourceCulture); }
        }

        internal static string RES_STR_INFO_0133 {
            get { return ResourceManager.GetString("RES_STR_INFO_0133", resourceCulture); }
        }

        internal static string RES_STR_INFO_0134 {
            get { return ResourceManager.GetString("RES_STR_INFO_0134", resourceCulture); }
        }

        internal static string RES_STR_INFO_0135 {
            get { return ResourceManager.GetString("RES_STR_INFO_0135", resourceCulture); }
        }

        internal static string RES_STR_INFO_0136 {
            get { return ResourceManager.GetString("RES_STR_INFO_0136", resourceCulture); }
        }

        internal static string RES_STR_INFO_0137 {
            get { return ResourceManager.GetString("RES_STR_INFO_0137", resourceCulture); }
        }

        internal static string RES_STR_INFO_0138 {
            get { return ResourceManager.GetString("RES_STR_INFO_0138", resourceCulture); }
        }

        internal static string RES_STR_INFO_0139 {
            get { return ResourceManager.GetString("RES_STR_INFO_0139", resourceCulture); }
        }

        internal static string RES_STR_INFO_0140 {
            get { return ResourceManager.GetString("RES_STR_INFO_0140", resourceCulture); }
        }

        internal static string RES_STR_INFO_0141 {
            get { return ResourceManager.GetString("RES_STR_INFO_0141", resourceCulture); }
        }

        internal static string RES_STR_INFO_0142 {
            get { return ResourceManager.GetString("RES_STR_INFO_0142", resourceCulture); }
        }

        internal static string RES_STR_INFO_0143 {
            get { return ResourceManager.GetString("RES_STR_INFO_0143", resourceCulture); }
        }

        internal static string RES_STR_INFO_0144 {
            get { return ResourceManager.GetString("RES_STR_INFO_0144", resourceCulture); }
        }

        internal static string RES_STR_INFO_0145 {
            get { return ResourceManager.GetString("RES_STR_INFO_0145", resourceCulture); }
        }

        internal static string RES_STR_INFO_0146 {
            get { return ResourceManager.GetString("RES_STR_INFO_0146", resourceCulture); }
        }

        internal static string RES_STR_INFO_0147 {
            get { return ResourceManager.GetString("RES_STR_INFO_0147", resourceCulture); }
        }

        internal static string RES_STR_INFO_0148 {
            get { return ResourceManager.GetString("RES_STR_INFO_0148", resourceCulture); }
        }

        internal static string RES_STR_INFO_0149 {
            get { return ResourceManager.GetString("RES_STR_INFO_0149", resourceCulture); }
        }

        internal static string RES_STR_INFO_0150 {
            get { return ResourceManager.GetString("RES_STR_INFO_0150", resourceCulture); }
        }

        internal static string RES_STR_INFO_0151 {
            get { return ResourceManager.GetString("RES_STR_INFO_0151", resourceCulture); }
        }

        internal static string RES_STR_INFO_0152 {
            get { return ResourceManager.GetString("RES_STR_INFO_0152", resourceCulture); }
        }

        internal static string RES_STR_INFO_0153 {
            get { return ResourceManager.GetString("RES_STR_INFO_0153", resourceCulture); }
        }

        internal static string RES_STR_INFO_0155 {
            get { return ResourceManager.GetString("RES_STR_INFO_0155", resourceCulture); }
        }

        internal static string RES_STR_INFO_0156 {
            get { return ResourceManager.GetString("RES_STR_INFO_0156", resourceCulture); }
        }

        internal static string RES_STR_INFO_0157 {
            get { return ResourceManager.GetString("RES_STR_INFO_0157", resourceCulture); }
        }

        internal static string RES_STR_INFO_0158 {
            get { return ResourceManager.GetString("RES_STR_INFO_0158", resourceCulture); }
        }

        internal static string RES_STR_INFO_0159 {
            get { return ResourceManager.GetString("RES_STR_INFO_0159", resourceCulture); }
        }

        internal static string RES_STR_INFO_0160 {
            get { return ResourceManager.GetString("RES_STR_INFO_0160", resourceCulture); }
        }

        internal static string RES_STR_INFO_0161 {
            get { return ResourceManager.GetString("RES_STR_INFO_0161", resourceCulture); }
        }

        internal static string RES_STR_INFO_0162 {
            get { return ResourceManager.GetString("RES_STR_INFO_0162", resourceCulture); }
        }

        internal static string RES_STR_INFO_0163 {
            get { return ResourceManager.GetString("RES_STR_INFO_0163", resourceCulture); }
        }

        internal static string RES_STR_INFO_0164 {
            get { return ResourceManager.GetString("RES_STR_INFO_0164", resourceCulture); }
        }

        internal static string RES_STR_INFO_0165 {
            get { return ResourceManager.GetString("RES_STR_INFO_0165", resourceCulture); }
        }

        internal static string RES_STR_INFO_0166 {
            get { return ResourceManager.GetString("RES_STR_INFO_0166", resourceCulture); }
        }

        internal static string RES_STR_INFO_0167 {
            get { return ResourceManager.GetString("RES_STR_INFO_0167", resourceCulture); }
        }

        internal static string RES_STR_INFO_0168 {
            get { return ResourceManager.GetString("RES_STR_INFO_0168", resourceCulture); }
        }

        internal static string RES_STR_INFO_0169 {
            get { return ResourceManager.GetString("RES_STR_INFO_0169", resourceCulture); }
        }

        internal static string RES_STR_INFO_0170 {
            get { return ResourceManager.GetString("RES_STR_INFO_0170", resourceCulture); }
        }

        internal static string RES_STR_INFO_0171 {
            get { return ResourceManager.GetString("RES_STR_INFO_0171", resourceCulture); }
        }

        internal static string RES_STR_INFO_0172 {
            get { return ResourceManager.GetString("RES_STR_INFO_0172", resourceCulture); }
        }

        internal static string RES_STR_INFO_0173 {
            get { return ResourceManager.GetString("RES_STR_INFO_0173", resourceCulture); }
        }

        internal static string RES_STR_INFO_0174 {
            get { return ResourceManager.GetString("RES_STR_INFO_0174", resourceCulture); }
        }

        internal static string RES_STR_INFO_0175 {
            get { return ResourceManager.GetString("RES_STR_INFO_0175", resourceCulture); }
        }

        internal static string RES_STR_INFO_0176 {
            get { return ResourceManager.GetString("RES_STR_INFO_0176", resourceCulture); }
        }

        internal static string RES_STR_INFO_0177 {
            get { return ResourceManager.GetString("RES_STR_INFO_0177", resourceCulture); }
        }

        internal static string RES_STR_INFO_0178 {
            get { return ResourceManager.GetString("RES_STR_INFO_0178", resourceCulture); }
        }

        internal static string RES_STR_INFO_0179 {
            get { return ResourceManager.GetString("RES_STR_INFO_0179", resourceCulture); }
        }

        internal static string RES_STR_INFO_0180 {
            get { return ResourceManager.GetString("RES_STR_INFO_0180", resourceCulture); }
        }

        internal static string RES_STR_INFO_0181 {
            get { return ResourceManager.GetString("RES_STR_INFO_0181", resourceCulture); }
        }

        internal static string RES_STR_INFO_0182 {
            get { return ResourceManager.GetString("RES_STR_INFO_0182", resourceCulture); }
        }

        internal static string RES_STR_INFO_0183 {
            get { return ResourceManager.GetString("RES_STR_INFO_0183", resourceCulture); }
        }

        internal static string RES_STR_INFO_0184 {
            get { return ResourceManager.GetString("RES_STR_INFO_0184", resourceCulture); }
        }

        internal static string RES_STR_INFO_0185 {
            get { return ResourceManager.GetString("RES_STR_INFO_0185", resourceCulture); }
        }

        internal static string RES_STR_INFO_0186 {
            get { return ResourceManager.GetString("RES_STR_INFO_0186", resourceCulture); }
        }

        internal static string RES_STR_INFO_0206 {
            get { return ResourceManager.GetString("RES_STR_INFO_0206", resourceCulture); }
        }

        internal static string RES_STR_INFO_0207 {
            get { return ResourceManager.GetString("RES_STR_INFO_0207", resourceCulture); }
        }

        internal static string RES_STR_INFO_0208 {
            get { return ResourceManager.GetString("RES_STR_INFO_0208", resourceCulture); }
        }

        internal static string RES_STR_INFO_0209 {
            get { return ResourceManager.GetString("RES_STR_INFO_0209", resourceCulture); }
        }

        internal static string RES_STR_INFO_0212 {
            get { return ResourceManager.GetString("RES_STR_INFO_0212", resourceCulture); }
        }

        internal static string RES_STR_INFO_0213 {
            get { return ResourceManager.GetString("RES_STR_INFO_0213", resourceCulture); }
        }

        internal static string RES_STR_INFO_0214 {
            get { return ResourceManager.GetString("RES_STR_INFO_0214", resourceCulture); }
        }

        internal static string RES_STR_INFO_0215 {
            get { return ResourceManager.GetString("RES_STR_INFO_0215", resourceCulture); }
        }

        internal static string RES_STR_INFO_0223 {
            get { return ResourceManager.GetString("RES_STR_INFO_0223", resourceCulture); }
        }

        internal static string RES_STR_INFO_0224 {
            get { return ResourceManager.GetString("RES_STR_INFO_0224", resourceCulture); }
        }

        internal static string RES_STR_INFO_0228 {
            get { return ResourceManager.GetString("RES_STR_INFO_0228", resourceCulture); }
        }

        internal static string RES_STR_INFO_0229 {
            get { return ResourceManager.GetString("RES_STR_INFO_0229", resourceCulture); }
        }

        internal static string RES_STR_INFO_0230 {
            get { return ResourceManager.GetString("RES_STR_INFO_0230", resourceCulture); }
        }

        internal static string RES_STR_INFO_0231 {
            get { return ResourceManager.GetString("RES_STR_INFO_0231", resourceCulture); }
        }

        internal static string RES_STR_INFO_0232 {
            get { return ResourceManager.GetString("RES_STR_INFO_0232", resourceCulture); }
        }

        internal static string RES_STR_INFO_0233 {
            get { return ResourceManager.GetString("RES_STR_INFO_0233", resourceCulture); }
        }

        internal static string RES_STR_INFO_0234 {
            get { return ResourceManager.GetString("RES_STR_INFO_0234", resourceCulture); }
        }

        internal static string RES_STR_INFO_0235 {
            get { return ResourceManager.GetString("RES_STR_INFO_0235", resourceCulture); }
        }

        internal static string RES_STR_INFO_0236 {
            get { return ResourceManager.GetString("RES_STR_INFO_0236", resourceCulture); }
        }

        internal static string RES_STR_INFO_0237 {
            get { return ResourceManager.GetString("RES_STR_INFO_0237", resourceCulture); }
        }

        internal static string RES_STR_INFO_0238 {
            get { return ResourceManager.GetString("RES_STR_INFO_0238", resourceCulture); }
        }

        internal static string RES_STR_INFO_0239 {
            get { return ResourceManager.GetString("RES_STR_INFO_0239", resourceCulture); }
        }

        internal static string RES_STR_INFO_0240 {
            get { return ResourceManager.GetString("RES_STR_INFO_0240", resourceCulture); }
        }

        internal static string RES_STR_INFO_0241 {
            get { return ResourceManager.GetString("RES_STR_INFO_0241", resourceCulture); }
        }

        internal static string RES_STR_INFO_0242 {
            get { return ResourceManager.GetString("RES_STR_INFO_0242", resourceCulture); }
        }

        internal static string RES_STR_INFO_0243 {
            get { return ResourceManager.GetString("RES_STR_INFO_0243", resourceCulture); }
        }

        internal static string RES_STR_INFO_0246 {
            get { return ResourceManager.GetString("RES_STR_INFO_0246", resourceCulture); }
        }

        internal static string RES_STR_INFO_0247 {
            get { return ResourceManager.GetString("RES_STR_INFO_0247", resourceCulture); }
        }

        internal static string RES_STR_INFO_0248 {
            get { return ResourceManager.GetString("RES_STR_INFO_0248", resourceCulture); }
        }

        internal static string RES_STR_INFO_0257 {
            get { return ResourceManager.GetString("RES_STR_INFO_0257", resourceCulture); }
        }

        internal static string RES_STR_INFO_0258 {
            get { return ResourceManager.GetString("RES_STR_INFO_0258", resourceCulture); }
        }

        internal static string RES_STR_INFO_0259 {
            get { return ResourceManager.GetString("RES_STR_INFO_0259", resourceCulture); }
        }

        internal static string RES_STR_INFO_0260 {
            get { return ResourceManager.GetString("RES_STR_INFO_0260", resourceCulture); }
        }

        internal static string RES_STR_INFO_0261 {
            get { return ResourceManager.GetString("RES_STR_INFO_0261", resourceCulture); }
        }

        internal static string RES_STR_INFO_0262 {
            get { return ResourceManager.GetString("RES_STR_INFO_0262", resourceCulture); }
        }

        internal static string RES_STR_INFO_0263 {
            get { return ResourceManager.GetString("RES_STR_INFO_0263", resourceCulture); }
        }

        internal static string RES_STR_INFO_0264 {
            get { return ResourceManager.GetString("RES_STR_INFO_0264", resourceCulture); }
        }

        internal static string RES_STR_INFO_0265 {
            get { return ResourceManager.GetString("RES_STR_INFO_0265", resourceCulture); }
        }

        internal static string RES_STR_INFO_0266 {
            get { return ResourceManager.GetString("RES_STR_INFO_0266", resourceCulture); }
        }

        internal static string RES_STR_INFO_0267 {
            get { return ResourceManager.GetString("RES_STR_INFO_0267", resourceCulture); }
        }

        internal static string RES_STR_INFO_0268 {
            get { return ResourceManager.GetString("RES_STR_INFO_0268", resourceCulture); }
        }

        internal static string RES_STR_INFO_0269 {
            get { return ResourceManager.GetString("RES_STR_INFO_0269", resourceCulture); }
        }

        internal static string RES_STR_INFO_0270 {
            get { return ResourceManager.GetString("RES_STR_INFO_0270", resourceCulture); }
        }

        internal static string RES_STR_INFO_0271 {
            get { return ResourceManager.GetString("RES_STR_INFO_0271", resourceCulture); }
        }

        internal static string RES_STR_INFO_0272 {
            get { return ResourceManager.GetString("RES_STR_INFO_0272", resourceCulture); }
        }

        internal static string RES_STR_INFO_0273 {
            get { return ResourceManager.GetString("RES_STR_INFO_0273", resourceCulture); }
        }

        internal static string RES_STR_INFO_0274 {
            get { return ResourceManager.GetString("RES_STR_INFO_0274", resourceCulture); }
        }

        internal static string RES_STR_INFO_0275 {
            get { return ResourceManager.GetString("RES_STR_INFO_0275", resourceCulture); }
        }

        internal static string RES_STR_INFO_0276 {
            get { return ResourceManager.GetString("RES_STR_INFO_0276", resourceCulture); }
        }

        internal static string RES_STR_INFO_0277 {
            get { return ResourceManager.GetString("RES_STR_INFO_0277", resourceCulture); }
        }

        internal static string RES_STR_INFO_0278 {
            get { return ResourceManager.GetString("RES_STR_INFO_0278", resourceCulture); }
        }

        internal static string RES_STR_INFO_0279 {
            get { return ResourceManager.GetString("RES_STR_INFO_0279", resourceCulture); }
        }

        internal static string RES_STR_INFO_0280 {
            get { return ResourceManager.GetString("RES_STR_INFO_0280", resourceCulture); }
        }

        internal static string RES_STR_INFO_0281 {
            get { return ResourceManager.GetString("RES_STR_INFO_0281", resourceCulture); }
        }

        internal static string RES_STR_INFO_0282 {
            get { return ResourceManager.GetString("RES_STR_INFO_0282", resourceCulture); }
        }

        internal static string RES_STR_INFO_0283 {
            get { return ResourceManager.GetString("RES_STR_INFO_0283", resourceCulture); }
        }

        internal static string RES_STR_INFO_0284 {
            get { return ResourceManager.GetString("RES_STR_INFO_0284", resourceCulture); }
        }

        internal static string RES_STR_INFO_0285 {
            get { return ResourceManager.GetString("RES_STR_INFO_0285", resourceCulture); }
        }

        internal static string RES_STR_INFO_0286 {
            get { return ResourceManager.GetString("RES_STR_INFO_0286", resourceCulture); }
        }

        internal static string RES_STR_INFO_0287 {
            get { return ResourceManager.GetString("RES_STR_INFO_0287", resourceCulture); }
        }

        internal static string RES_STR_INFO_0288 {
            get { return ResourceManager.GetString("RES_STR_INFO_0288", resourceCulture); }
        }

        internal static string RES_STR_INFO_0289 {
            get { return ResourceManager.GetString("RES_STR_INFO_0289", resourceCulture); }
        }

        internal static string RES_STR_INFO_0290 {
            get { return ResourceManager.GetString("RES_STR_INFO_0290", resourceCulture); }
        }

        internal static string RES_STR_INFO_0291 {
            get { return ResourceManager.GetString("RES_STR_INFO_0291", resourceCulture); }
        }

        internal static string RES_STR_INFO_0292 {
            get { return ResourceManager.GetString("RES_STR_INFO_0292", resourceCulture); }
        }

        internal static string RES_STR_INFO_0293 {
            get { return ResourceManager.GetString("RES_STR_INFO_0293", resourceCulture); }
        }

        internal static string RES_STR_INFO_0294 {
            get { return ResourceManager.GetString("RES_STR_INFO_0294", resourceCulture); }
        }

        internal static string RES_STR_INFO_0295 {
            get { return ResourceManager.GetString("RES_STR_INFO_0295", resourceCulture); }
        }

        internal static string RES_STR_INFO_0296 {
            get { return ResourceManager.GetString("RES_STR_INFO_0296", resourceCulture); }
        }

        internal static string RES_STR_INFO_0297 {
            get { return ResourceManager.GetString("RES_STR_INFO_0297", resourceCulture); }
        }

        internal static string RES_STR_INFO_0298 {
            get { return ResourceManager.GetString("RES_STR_INFO_0298", resourceCulture); }
        }

        internal static string RES_STR_INFO_0299 {
            get { return ResourceManager.GetString("RES_STR_INFO_0299", resourceCulture); }
        }

        internal static string RES_STR_INFO_0300 {
            get { return ResourceManager.GetString("RES_STR_INFO_0300", resourceCulture); }
        }

        internal static string RES_STR_INFO_0301 {
            get { return ResourceManager.GetString("RES_STR_INFO_0301", resourceCulture); }
        }

        internal static string RES_STR_INFO_0302 {
            get { return ResourceManager.GetString("RES_STR_INFO_0302", resourceCulture); }
        }

        internal static string RES_STR_INFO_0304 {
            get { return ResourceManager.GetString("RES_STR_INFO_0304", resourceCulture); }
        }

        internal static string RES_STR_INFO_0305 {
            get { return ResourceManager.GetString("RES_STR_INFO_0305", resourceCulture); }
        }

        internal static string RES_STR_INFO_0306 {
            get { return ResourceManager.GetString("RES_STR_INFO_0306", resourceCulture); }
        }

        internal static string RES_STR_INFO_0307 {
            get { return ResourceManager.GetString("RES_STR_INFO_0307", resourceCulture); }
        }

        internal static string RES_STR_INFO_0308 {
            get { return ResourceManager.GetString("RES_STR_INFO_0308", resourceCulture); }
        }

        internal static string RES_STR_INFO_0309 {
            get { return ResourceManager.GetString("RES_STR_INFO_0309", resourceCulture); }
        }

        internal static string RES_STR_INFO_0310 {
            get { return ResourceManager.GetString("RES_STR_INFO_0310", resourceCulture); }
        }

        internal static string RES_STR_INFO_0311 {
            get { return ResourceManager.GetString("RES_STR_INFO_0311", resourceCulture); }
        }

        internal static string RES_STR_INFO_0312 {
            get { return ResourceManager.GetString("RES_STR_INFO_0312", resourceCulture); }
        }

        internal static string RES_STR_INFO_0313 {
            get { return ResourceManager.GetString("RES_STR_INFO_0313", resourceCulture); }
        }

        internal static string RES_STR_INFO_0317 {
            get { return ResourceManager.GetString("RES_STR_INFO_0317", resourceCulture); }
        }

        internal static string RES_STR_INFO_0318 {
            get { return ResourceManager.GetString("RES_STR_INFO_0318", resourceCulture); }
        }

        internal static string RES_STR_INFO_0319 {
            get { return ResourceManager.GetString("RES_STR_INFO_0319", resourceCulture); }
        }

        internal static string RES_STR_INFO_0320 {
            get { return ResourceManager.GetString("RES_STR_INFO_0320", resourceCulture); }
        }

        internal static string RES_STR_INFO_0321 {
            get { return ResourceManager.GetString("RES_STR_INFO_0321", resourceCulture); }
        }

        internal static string RES_STR_INFO_0322 {
            get { return ResourceManager.GetString("RES_STR_INFO_0322", resourceCulture); }
        }

        internal static string RES_STR_INFO_0323 {
            get { return ResourceManager.GetString("RES_STR_INFO_0323", resourceCulture); }
        }

        internal static string RES_STR_INFO_0324 {
            get { return ResourceManager.GetString("RES_STR_INFO_0324", resourceCulture); }
        }

        internal static string RES_STR_INFO_0325 {
            get { return ResourceManager.GetString("RES_STR_INFO_0325", resourceCulture); }
        }

        internal static string RES_STR_INFO_0326 {
            get { return ResourceManager.GetString("RES_STR_INFO_0326", resourceCulture); }
        }

        internal static string RES_STR_INFO_0327 {
            get { return ResourceManager.GetString("RES_STR_INFO_0327", resourceCulture); }
        }

        internal static string RES_STR_INFO_0328 {
            get { return ResourceManager.GetString("RES_STR_INFO_0328", resourceCulture); }
        }

        internal static string RES_STR_INFO_0329 {
            get { return ResourceManager.GetString("RES_STR_INFO_0329", resourceCulture); }
        }

        internal static string RES_STR_INFO_0330 {
            get { return ResourceManager.GetString("RES_STR_INFO_0330", resourceCulture); }
        }

        internal static string RES_STR_INFO_0332 {
            get { return ResourceManager.GetString("RES_STR_INFO_0332", resourceCulture); }
        }

        internal static string RES_STR_INFO_0333 {
            get { return ResourceManager.GetString("RES_STR_INFO_0333", resourceCulture); }
        }

        internal static string RES_STR_INFO_0334 {
            get { return ResourceManager.GetString("RES_STR_INFO_0334", resourceCulture); }
        }

        internal static string RES_STR_INFO_0335 {
            get { return ResourceManager.GetString("RES_STR_INFO_0335", resourceCulture); }
        }

        internal static string RES_STR_INFO_0338 {
            get { return ResourceManager.GetString("RES_STR_INFO_0338", resourceCulture); }
        }

        internal static string RES_STR_INFO_0339 {
            get { return ResourceManager.GetString("RES_STR_INFO_0339", resourceCulture); }
        }

        internal static string RES_STR_INFO_0340 {
            get { return ResourceManager.GetString("RES_STR_INFO_0340", resourceCulture); }
        }

        internal static string RES_STR_INFO_0341 {
            get { return ResourceManager.GetString("RES_STR_INFO_0341", resourceCulture); }
        }

        internal static string RES_STR_INFO_0342 {
            get { return ResourceManager.GetString("RES_STR_INFO_0342", resourceCulture); }
        }

        internal static string RES_STR_INFO_0343 {
            get { return ResourceManager.GetString("RES_STR_INFO_0343", resourceCulture); }
        }

        internal static string RES_STR_INFO_0344 {
            get { return ResourceManager.GetString("RES_STR_INFO_0344", resourceCulture); }
        }

        internal static string RES_STR_INFO_0345 {
            get { return ResourceManager.GetString("RES_STR_INFO_0345", resourceCulture); }
        }

        internal static string RES_STR_INFO_0346 {
            get { return ResourceManager.GetString("RES_STR_INFO_0346", resourceCulture); }
        }

        internal static string RES_STR_INFO_0347 {
            get { return ResourceManager.GetString("RES_STR_INFO_0347", resourceCulture); }
        }

        internal static string RES_STR_INFO_0348 {
            get { return ResourceManager.GetString("RES_STR_INFO_0348", resourceCulture); }
        }

        internal static string RES_STR_INFO_0349 {
            get { return ResourceManager.GetString("RES_STR_INFO_0349", resourceCulture); }
        }

        internal static string RES_STR_INFO_0350 {
            get { return ResourceManager.GetString("RES_STR_INFO_0350", resourceCulture); }
        }

        internal static string RES_STR_INFO_0351 {
            get { return ResourceManager.GetString("RES_STR_INFO_0351", resourceCulture); }
        }

        internal static string RES_STR_INFO_0352 {
            get { return ResourceManager.GetString("RES_STR_INFO_0352", resourceCulture); }
        }

        internal static string RES_STR_INFO_0353 {
            get { return ResourceManager.GetString("RES_STR_INFO_0353", resourceCulture); }
        }

        internal static string RES_STR_INFO_0354 {
            get { return ResourceManager.GetString("RES_STR_INFO_0354", resourceCulture); }
        }

        internal static string RES_STR_INFO_0355 {
            get { return ResourceManager.GetString("RES_STR_INFO_0355", resourceCulture); }
        }

        internal static string RES_STR_INFO_0356 {
            get { return ResourceManager.GetString("RES_STR_INFO_0356", resourceCulture); }
        }

        internal static string RES_STR_INFO_0357 {
            get { return ResourceManager.GetString("RES_STR_INFO_0357", resourceCulture); }
        }

        internal static string RES_STR_INFO_0358 {
            get { return ResourceManager.GetString("RES_STR_INFO_0358", resourceCulture); }
        }

        internal static string RES_STR_INFO_0359 {
            get { return ResourceManager.GetString("RES_STR_INFO_0359", resourceCulture); }
        }

        internal static string RES_STR_INFO_0360 {
            get { return ResourceManager.GetString("RES_STR_INFO_0360", resourceCulture); }
        }

        internal static string RES_STR_INFO_0372 {
            get { return ResourceManager.GetString("RES_STR_INFO_0372", resourceCulture); }
        }

        internal static string RES_STR_INFO_0373 {
            get { return ResourceManager.GetString("RES_STR_INFO_0373", resourceCulture); }
        }

        internal static string RES_STR_INFO_0375 {
            get { return ResourceManager.GetString("RES_STR_INFO_0375", resourceCulture); }
        }

        internal static string RES_STR_INFO_0376 {
            get { return ResourceManager.GetString("RES_STR_INFO_0376", resourceCulture); }
        }

        internal static string RES_STR_INFO_0377 {
            get { return ResourceManager.GetString("RES_STR_INFO_0377", resourceCulture); }
        }

        internal static string RES_STR_INFO_0378 {
            get { return ResourceManager.GetString("RES_STR_INFO_0378", resourceCulture); }
        }

        internal static string RES_STR_INFO_0379 {
            get { return ResourceManager.GetString("RES_STR_INFO_0379", resourceCulture); }
        }

        internal static string RES_STR_INFO_0380 {
            get { return ResourceManager.GetString("RES_STR_INFO_0380", resourceCulture); }
        }

        internal static string RES_STR_INFO_0382 {
            get { return ResourceManager.GetString("RES_STR_INFO_0382", resourceCulture); }
        }

        internal static string RES_STR_INFO_0383 {
            get { return ResourceManager.GetString("RES_STR_INFO_0383", resourceCulture); }
        }

        internal static string RES_STR_INFO_0384 {
            get { return ResourceManager.GetString("RES_STR_INFO_0384", resourceCulture); }
        }

        internal static string RES_STR_INFO_0385 {
            get { return ResourceManager.GetString("RES_STR_INFO_0385", resourceCulture); }
        }

        internal static string RES_STR_INFO_0386 {
            get { return ResourceManager.GetString("RES_STR_INFO_0386", resourceCulture); }
        }

        internal static string RES_STR_INFO_0393 {
            get { return ResourceManager.GetString("RES_STR_INFO_0393", resourceCulture); }
        }

        internal static string RES_STR_INFO_0394 {
            get { return ResourceManager.GetString("RES_STR_INFO_0394", resourceCulture); }
        }

        internal static string RES_STR_INFO_0395 {
            get { return ResourceManager.GetString("RES_STR_INFO_0395", resourceCulture); }
        }

        internal static string RES_STR_INFO_0397 {
            get { return ResourceManager.GetString("RES_STR_INFO_0397", resourceCulture); }
        }
    }
}
