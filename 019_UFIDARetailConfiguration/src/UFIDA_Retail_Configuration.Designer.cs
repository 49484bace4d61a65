namespace UFIDA.Retail.Configuration {
    
    
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class UFIDA_Retail_Configuration {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_Configuration() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.Configuration.UFIDA.Retail.Configuration", typeof(UFIDA_Retail_Configuration).Assembly);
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
        ///   Looks up a localized string similar to 唯一码快速注册.
        /// </summary>
        internal static string RES_STR_CONTROL_FormOnlyCode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormOnlyCode_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 取消(&amp;C).
        /// </summary>
        internal static string RES_STR_CONTROL_FormOnlyCode_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormOnlyCode_btnCancel_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 确定(&amp;O).
        /// </summary>
        internal static string RES_STR_CONTROL_FormOnlyCode_btnOK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormOnlyCode_btnOK_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 唯一码:.
        /// </summary>
        internal static string RES_STR_CONTROL_FormOnlyCode_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormOnlyCode_label1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 选择注册门店.
        /// </summary>
        internal static string RES_STR_CONTROL_FormSelectStore_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectStore_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店.
        /// </summary>
        internal static string RES_STR_CONTROL_FormSelectStore_fchrStoreName_HeaderText {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormSelectStore_fchrStoreName_HeaderText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 配置向导.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 上一步(&amp;B).
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_btnBack_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_btnBack_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 取消(&amp;C).
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_btnCancel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_btnCancel_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 完成(&amp;F).
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_btnFinish_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_btnFinish_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 下一步(&amp;N).
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_btnNext_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_btnNext_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 默认值(&amp;R).
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_btnReset_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_btnReset_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 帮助信息.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmConfigurationWizzard_labelHelp_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmConfigurationWizzard_labelHelp_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 测试连接(&amp;T).
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_btnTest_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_btnTest_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 使用 Windows 身份验证.
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_checkBoxSSPI_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_checkBoxSSPI_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 数据库服务器.
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_groupBoxDatabase_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_groupBoxDatabase_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 数据库:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_labelDatabase_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_labelDatabase_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 密码:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_labelPassword_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_labelPassword_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 服务器:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_labelServer_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_labelServer_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 用户:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCDatabaseConfiguration_labelUserName_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCDatabaseConfiguration_labelUserName_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 使用客户显示屏（第二个显示器）.
        /// </summary>
        internal static string RES_STR_CONTROL_UCEquipmentManage_checkBoxDualView_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCEquipmentManage_checkBoxDualView_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 使用触摸屏.
        /// </summary>
        internal static string RES_STR_CONTROL_UCEquipmentManage_checkBoxTouchPanel_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCEquipmentManage_checkBoxTouchPanel_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 弹出屏幕键盘.
        /// </summary>
        internal static string RES_STR_CONTROL_UCEquipmentManage_checkBoxVirtKeyboard_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCEquipmentManage_checkBoxVirtKeyboard_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 外设.
        /// </summary>
        internal static string RES_STR_CONTROL_UCEquipmentManage_groupBoxEquipment_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCEquipmentManage_groupBoxEquipment_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 打印机.
        /// </summary>
        internal static string RES_STR_CONTROL_UCPrintConfiguration_groupBoxPrinter_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCPrintConfiguration_groupBoxPrinter_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 多台小票打印机:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCPrintConfiguration_labelMultiPOSPrinters_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCPrintConfiguration_labelMultiPOSPrinters_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 小票打印机:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCPrintConfiguration_labelPOSPrinter_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCPrintConfiguration_labelPOSPrinter_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 报表打印机:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCPrintConfiguration_labelReportPrinter_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCPrintConfiguration_labelReportPrinter_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 唯一码快速注册(&amp;T).
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_btnOnlyCode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_btnOnlyCode_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 注册(&amp;S).
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_btnTest_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_btnTest_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 启用域用户验证.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_checkBoxNetworkCredential_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_checkBoxNetworkCredential_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 与后台服务器相同.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_checkBoxSameServer_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_checkBoxSameServer_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 注册.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_groupBox1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_groupBox1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 补丁服务器配置.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_groupBoxProxy_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_groupBoxProxy_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 零售管理端服务器配置.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_groupBoxServer_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_groupBoxServer_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 域:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label12_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label12_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 密码:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label13_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label13_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 用户:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label14_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label14_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 服务器地址:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 端口:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店接口标识:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label3_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 服务器地址:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label4_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 端口:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label5_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店注册键值:.
        /// </summary>
        internal static string RES_STR_CONTROL_UCServerConfiguration_label6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCServerConfiguration_label6_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 创建门店Web服务(&amp;W).
        /// </summary>
        internal static string RES_STR_CONTROL_UCStoreWebServiceConfiguration_btnCreate_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCStoreWebServiceConfiguration_btnCreate_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务供零售管理端查询本门店的数据。单击“创建门店Web服务”在本机的 IIS 中创建虚拟目录 StoreWS。.
        /// </summary>
        internal static string RES_STR_CONTROL_UCStoreWebServiceConfiguration_labelContent_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCStoreWebServiceConfiguration_labelContent_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 已完成所有配置。请单击“完成”保存配置。.
        /// </summary>
        internal static string RES_STR_CONTROL_UCWizzardFinish_labelContent_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCWizzardFinish_labelContent_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 配置完成.
        /// </summary>
        internal static string RES_STR_CONTROL_UCWizzardFinish_labelFinish_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCWizzardFinish_labelFinish_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 本向导将帮助您配置门店客户端：数据库、零售管理端服务器、门店Web服务、打印机和外设。
        ///   
        ///   请单击“下一步”继续。.
        /// </summary>
        internal static string RES_STR_CONTROL_UCWizzardStart_labelContent_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCWizzardStart_labelContent_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 欢迎使用门店客户端配置向导.
        /// </summary>
        internal static string RES_STR_CONTROL_UCWizzardStart_labelWelcome_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UCWizzardStart_labelWelcome_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 没有找到门店的注册信息，请检查唯一码或账套操作员。.
        /// </summary>
        internal static string RES_STR_INFO_0002 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店的接口标识或注册键值为空，请在零售管理端重新生成注册信息。.
        /// </summary>
        internal static string RES_STR_INFO_0003 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 保存配置信息失败，请检查配置文件是否可写。.
        /// </summary>
        internal static string RES_STR_INFO_0004 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务的目录不存在，请重新安装门店客户端。.
        /// </summary>
        internal static string RES_STR_INFO_0006 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务的虚拟目录已经存在，是否更新？.
        /// </summary>
        internal static string RES_STR_INFO_0007 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务的虚拟目录更新成功。.
        /// </summary>
        internal static string RES_STR_INFO_0008 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务的虚拟目录更新失败。.
        /// </summary>
        internal static string RES_STR_INFO_0009 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务的虚拟目录创建成功。.
        /// </summary>
        internal static string RES_STR_INFO_0010 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务的虚拟目录创建失败。.
        /// </summary>
        internal static string RES_STR_INFO_0011 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 修改 ASP.NET 进程账户失败，请手工修改 machine.config。.
        /// </summary>
        internal static string RES_STR_INFO_0012 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 本机没有安装 IIS，无法创建门店Web服务。.
        /// </summary>
        internal static string RES_STR_INFO_0013 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 没有找到 IIS 的默认网站，无法创建门店Web服务。.
        /// </summary>
        internal static string RES_STR_INFO_0014 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 服务器连接成功。.
        /// </summary>
        internal static string RES_STR_INFO_0016 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入数据库服务器。.
        /// </summary>
        internal static string RES_STR_INFO_0017 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入数据库名称。.
        /// </summary>
        internal static string RES_STR_INFO_0018 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入数据库用户。.
        /// </summary>
        internal static string RES_STR_INFO_0019 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 数据库连接成功。.
        /// </summary>
        internal static string RES_STR_INFO_0020 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 数据库连接失败，请检查服务器、用户、密码和数据库名称。.
        /// </summary>
        internal static string RES_STR_INFO_0021 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 数据库连接失败。是否仍然使用这个配置？.
        /// </summary>
        internal static string RES_STR_INFO_0022 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 保存外设设置失败：.
        /// </summary>
        internal static string RES_STR_INFO_0023 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入唯一码。.
        /// </summary>
        internal static string RES_STR_INFO_0024 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入服务器端口。.
        /// </summary>
        internal static string RES_STR_INFO_0030 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 服务器端口必须是数字。.
        /// </summary>
        internal static string RES_STR_INFO_0031 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店接口标识格式不正确。.
        /// </summary>
        internal static string RES_STR_INFO_0032 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入补丁服务器地址。.
        /// </summary>
        internal static string RES_STR_INFO_0033 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入补丁服务器端口。.
        /// </summary>
        internal static string RES_STR_INFO_0034 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 补丁服务器端口必须是数字。.
        /// </summary>
        internal static string RES_STR_INFO_0035 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 连接零售管理端服务器失败：.
        /// </summary>
        internal static string RES_STR_INFO_0036 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 无法连接零售管理端服务器，请检查服务器地址和端口。.
        /// </summary>
        internal static string RES_STR_INFO_0037 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 欢迎.
        /// </summary>
        internal static string RES_STR_INFO_0040 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 欢迎使用配置向导。.
        /// </summary>
        internal static string RES_STR_INFO_0041 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 数据库配置.
        /// </summary>
        internal static string RES_STR_INFO_0042 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 配置门店数据库的服务器、登录方式和数据库名称。.
        /// </summary>
        internal static string RES_STR_INFO_0043 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 门店Web服务配置.
        /// </summary>
        internal static string RES_STR_INFO_0044 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 在本机的 IIS 中创建门店Web服务。.
        /// </summary>
        internal static string RES_STR_INFO_0045 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 服务器配置.
        /// </summary>
        internal static string RES_STR_INFO_0046 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 配置零售管理端服务器、补丁服务器和门店注册信息。.
        /// </summary>
        internal static string RES_STR_INFO_0047 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 打印配置.
        /// </summary>
        internal static string RES_STR_INFO_0048 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 选择报表打印机和小票打印机。.
        /// </summary>
        internal static string RES_STR_INFO_0049 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 外设管理.
        /// </summary>
        internal static string RES_STR_INFO_0050 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 设置触摸屏、屏幕键盘和客户显示屏。.
        /// </summary>
        internal static string RES_STR_INFO_0051 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 完成.
        /// </summary>
        internal static string RES_STR_INFO_0052 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 单击“完成”保存配置。.
        /// </summary>
        internal static string RES_STR_INFO_0053 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 零售管理端Web服务的端口，默认为 80。.
        /// </summary>
        internal static string RES_STR_INFO_0055 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 零售管理端Web服务器的地址（计算机名或 IP 地址）。.
        /// </summary>
        internal static string RES_STR_INFO_0056 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 请输入管理端账套操作员和密码。.
        /// </summary>
        internal static string RES_STR_INFO_0060 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0060", resourceCulture);
            }
        }
    }
}
