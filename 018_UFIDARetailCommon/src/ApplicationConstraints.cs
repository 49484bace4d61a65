namespace UFIDA.Retail.Common
{
    /// <summary>
    /// Names and defaults the parts share: DataSet table and column names that templates and SQL
    /// use as well, folders and files under the installation folder, and setting defaults.
    /// </summary>
    public sealed class ApplicationConstraints
    {
        private ApplicationConstraints()
        {
        }

        #region 数据集表名与列名
        /// <summary>单据主表</summary>
        public const string MainTableName = "Main";
        /// <summary>单据明细表</summary>
        public const string DetailTableName = "DTDetail";
        /// <summary>串号表</summary>
        public const string SerialNoTableName = "DTSerialNo";
        /// <summary>储值卡号表</summary>
        public const string SavingCardNOTableName = "DTSavingCardNO";
        /// <summary>无序列号礼券表</summary>
        public const string UnSerialGiftToKenNoTableName = "DTGiftToKenNO";
        /// <summary>串号表主键</summary>
        public const string SNIDNAME = "fchrID";
        /// <summary>串号表对应的单据ID</summary>
        public const string SNRECEIPTIDNAME = "fchrReceiptID";
        /// <summary>串号表对应的单据明细ID</summary>
        public const string SNRECEIPTDETAILIDNAME = "fchrReceiptDetailID";
        /// <summary>串号</summary>
        public const string SETIALNONAME = "fchrSN";
        /// <summary>串号错误信息</summary>
        public const string SETILALNOERROR = "fchrErrorInfo";
        /// <summary>列表中的选择列</summary>
        public const string SelectColumnName = "fbitSelect";
        /// <summary>列表中的单据ID列</summary>
        public const string C_IDColumn_Name = "C_ID";
        /// <summary>空的ID值（如无货位）</summary>
        public const string NullValueID = "00000000-0000-0000-0000-000000000000";
        /// <summary>数据集扩展属性：模板ID</summary>
        public const string TemplateIDName = "TemplateID";
        /// <summary>盘点单保存所用的数据源模板</summary>
        public const string TemplateIDValueSave = "Save_CheckSetout";
        /// <summary>保存时传入的用户信息</summary>
        public const string XmlVouch = "<Data/>";
        /// <summary>保存结果中单号所在的节点</summary>
        public const string CheckSetoutVouchCode = "fchrCode";
        public const string Data = "Data";
        public const string When = "When";
        public const string Condition = "Condition";
        public const string Value = "Value";
        public const string Slash = "/";
        public const string AND = " AND ";
        /// <summary>值控件取值的属性</summary>
        public const string ValueControlPropName = "ControlValue";
        /// <summary>模板中数据源链接的属性</summary>
        public const string DataSourceLinkProperty = "DataSourceLink";
        /// <summary>备注最大长度</summary>
        public const int DefaultDescriptionLength = 255;
        #endregion

        #region 界面
        public const string ValueControlPanelName = "ValueControlPanel";
        public const string ToolBarPanelName = "ToolBarPanel";
        public const string TailPanelName = "TailPanel";
        public const int DetailControlHeight = 24;
        public const int DetailSubControlHeight = 21;
        #endregion

        #region 目录与文件
        /// <summary>数据目录（DataPath）</summary>
        public const string DataDirectory = "Data";
        /// <summary>用户数据目录</summary>
        public const string UserDataDirectory = "User";
        public const string ImageDirectory = "Images";
        public const string DatabaseDirectory = "Database";
        public const string DatabaseBackupDirectory = "Backup";
        public const string DatabaseBackupInfoFileName = "BackupInfo.xml";
        public const string StoreWSDirectory = "StoreWS";
        public const string ReferDirectoryPath = "Data\\XML\\Refer";
        public const string ReceiptDirectoryPath = "Data\\XML\\Receipt";
        public const string ReceiptDirectoryName = "Receipt";
        public const string ChartsDirectoryPath = "Data\\XML\\Charts";
        public const string ChartsDirectoryName = "Charts";
        public const string MenuDirectoryName = "Menu";
        public const string CustomMainQuickAccessFilePath = "Data\\XML\\Menu\\MainQuickAccess.xml";
        public const string StartPageCustemImageDirectory = "Images\\Custom";
        public const string CustomRetailSettingFilePath = "Data\\XML\\Receipt\\单据_零售单模板.xml";
        public const string CustomTemplateDirectoryPath = "Data\\XML\\Template\\Custom";
        public const string BaseTableConfigFilePath = "Data\\XML\\Config\\BaseTableConfig.xml";
        public const string HelpFilePath = "Help\\Retail.chm";
        public const string UpgradeLogFilePath = "User\\Upgrade.log";
        public const string UpgradeScriptFilePath = "Data\\Database\\Upgrade";
        public const string UpdateSQLFilePath = "User\\UpgradeSQL";
        public const string PrintControlFileName = "PrintControl.ocx";
        public const string POSPrintControlFileName = "POSPrintControl.ocx";
        #endregion

        #region 缺省设置
        public const string SysConn = "SysConn";
        public const string SystemUserName = "SYSTEM";
        public const string DefaultServerAddress = "127.0.0.1";
        public const int DefaultServerPort = 8080;
        public const string DefaultDatabaseName = "RetailStore";
        public const int DefaultBackupConnectionTimeout = 600;
        #endregion
    }
}
