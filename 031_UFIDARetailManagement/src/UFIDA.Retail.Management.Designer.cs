namespace UFIDA.Retail.Management {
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
    internal class UFIDA_Retail_Management {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_Management() {
        }
        
        /// <summary>
        ///   返回此类使用的缓存的 ResourceManager 实例。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.Management.UFIDA.Retail.Management", typeof(UFIDA_Retail_Management).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   使用此强类型资源类，为所有资源查找
        ///   当前线程的 CurrentUICulture 属性。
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
        
        internal static string RES_STR_CONTROL_FormWaiting_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormWaiting_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmAutoBackupWaiting_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmAutoBackupWaiting_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmAutoBackupWaiting_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmAutoBackupWaiting_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_btnBackup_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_btnBackup_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_btnBrowseBackupFile_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_btnBrowseBackupFile_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_saveFileDialogBackup_Filter {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_saveFileDialogBackup_Filter", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseBackup_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseBackup_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseMaintain_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseMaintain_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseMaintain_btnStart_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseMaintain_btnStart_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseMaintain_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseMaintain_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_btnBrowseBackupFile_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_btnBrowseBackupFile_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_btnRestore_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_btnRestore_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupFilePath_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupFilePath_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupName_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupTime_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_columnHeaderBackupTime_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_openFileDialogRestore_Filter {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_openFileDialogRestore_Filter", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmDatabaseRestore_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmDatabaseRestore_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_btn_ClearData_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_btn_ClearData_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_btn_SysInit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_btn_SysInit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_btnDownloadItemStocks_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_btnDownloadItemStocks_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_btnDownloadOweVouch_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_btnDownloadOweVouch_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_btnDownloadPreRetailVouch_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_btnDownloadPreRetailVouch_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_btnExit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_btnExit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_checkBoxAutoBackupDatabase_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_checkBoxAutoBackupDatabase_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_gpClear_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_gpClear_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_gpOweRetailvouch_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_gpOweRetailvouch_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_gpPreRetailVouch_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_gpPreRetailVouch_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_groupBoxInitialize_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_groupBoxInitialize_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmDataMgmt_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmDataMgmt_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_btnCancel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_btnRetstore_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_btnRetstore_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_btnSave_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_btnSave_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxAllowChange_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxAllowChange_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxAllowNegative_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxAllowNegative_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxAllowOpenDrawer_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxAllowOpenDrawer_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxAllowRemedy_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxAllowRemedy_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxAllowReturn_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxAllowReturn_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxRetailDeliver_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxRetailDeliver_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxRetailPre_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxRetailPre_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_checkBoxRetailReturn_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_checkBoxRetailReturn_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_chkEnableOperator_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_chkEnableOperator_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_chkPwdExpired_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_chkPwdExpired_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_groupBox1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_groupBox1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_groupBox2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_groupBox2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_groupBox3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_groupBox3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_groupBox4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_groupBox4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_groupBox5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_groupBox5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label10_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label11_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label11_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label12_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label12_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label4_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label8_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_label9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_label9_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_rbDiscountRatio_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_rbDiscountRatio_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_rbDiscountSum_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_rbDiscountSum_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_rbNoDiscount_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_rbNoDiscount_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_refName_Caption {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_refName_Caption", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_refName_ToolTips {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_refName_ToolTips", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmEditOperator_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmEditOperator_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLogging_cm_Menu_Refresh_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLogging_cm_Menu_Refresh_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLogging_columnHeader1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLogging_columnHeader1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLogging_columnHeader2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLogging_columnHeader2_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLogging_columnHeader5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLogging_columnHeader5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmLogging_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmLogging_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_btnAdd_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_btnAdd_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_btnDel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_btnDel_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_btnEdit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_btnEdit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_btnRefresh_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_btnRefresh_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_btnView_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_btnView_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridBoolColumn_EnableOper_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridBoolColumn_EnableOper_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridBoolColumn_Valid_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridBoolColumn_Valid_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Days_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Days_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountRatio_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountRatio_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountRatioHighLimit_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountRatioHighLimit_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountSum_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_DiscountSum_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_LoginName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_LoginName_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Name_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Name_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Source_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_dataGridTextBoxColumn_Source_HeaderText", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmOperators_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmOperators_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmParameter_btnRefresh_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmParameter_btnRefresh_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmParameter_groupBox3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmParameter_groupBox3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmParameter_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmParameter_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_btnClose_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_btnExport_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_btnExport_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_btnHelp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_btnHelp_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_btnImport_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_btnImport_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_btnRestore_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_btnRestore_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_openFileDialogSetting_Filter {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_openFileDialogSetting_Filter", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_saveFileDialogSetting_Filter {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_saveFileDialogSetting_Filter", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_FrmSettingManagement_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmSettingManagement_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_btn_ClearData_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_btn_ClearData_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_btn_SaveParam_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_btn_SaveParam_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_btn_SysInit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_btn_SysInit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_btnExit_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_btnExit_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_chkbInitRule_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_chkbInitRule_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_chkbTip_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_chkbTip_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_chkbTipDefault_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_chkbTipDefault_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_groupBox1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_groupBox1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_groupBox3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_groupBox3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_groupBox5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_groupBox5_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_groupBox6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_groupBox6_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_label10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_label10_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_label3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_label7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_label7_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_label8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_label8_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_label9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_label9_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_labRule_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_labRule_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_lblDesc_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_lblDesc_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_tabPage1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_tabPage1_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_tabPage3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_tabPage3_Text", resourceCulture);
            }
        }
        
        internal static string RES_STR_CONTROL_frmSysMgmt_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_frmSysMgmt_Text", resourceCulture);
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
        
        internal static string RES_STR_INFO_0119 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0119", resourceCulture);
            }
        }
    }
}
