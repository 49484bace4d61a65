namespace UFIDA.Retail.ControlPanel {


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
	class UFIDA_Retail_ControlPanel {
		
		private static global::System.Resources.ResourceManager resourceMan;
		
		private static global::System.Globalization.CultureInfo resourceCulture;
		
		[global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
		internal UFIDA_Retail_ControlPanel() {
		}
		
		/// <summary>
		///   返回此类使用的缓存的 ResourceManager 实例。
		/// </summary>
		[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
		internal static global::System.Resources.ResourceManager ResourceManager {
			get {
				if (object.ReferenceEquals(resourceMan, null)) {
					global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.ControlPanel.UFIDA.Retail.ControlPanel", typeof(UFIDA_Retail_ControlPanel).Assembly);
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
		///   查找类似 确定(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormCheckHostFix_btn1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormCheckHostFix_btn1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 打开所有文件(&amp;F) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormCheckHostFix_btn2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormCheckHostFix_btn2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 打印登录密码(&amp;F) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormCheckHostFix_btn3_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormCheckHostFix_btn3_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统零售管理系统 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormCheckHostFix_label1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormCheckHostFix_label1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 检查系统文件 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormCheckHostFix_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormCheckHostFix_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 取消(&amp;C) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_btnCancel_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_btnCancel_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 修改密码(&amp;M) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_btnChangePwd_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_btnChangePwd_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_btnLogin_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_btnLogin_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 退格 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_keyboardButton1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_keyboardButton1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 关闭 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_keyboardButton2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_keyboardButton2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 小写 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_keyboardButton3_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_keyboardButton3_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 空格 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_keyboardButton4_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_keyboardButton4_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 营业班:(&amp;T) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_label2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_label2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 密  码：(&amp;P) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_label3_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_label3_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员:(&amp;U) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_label4_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_label4_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 标签 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_lblVerName_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_lblVerName_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员登录 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormNewLogin_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormNewLogin_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确定(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_btnOK_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_btnOK_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库更新信息： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_label2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_label2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 更新时间： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_lbDatabaseUpdateTime_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lbDatabaseUpdateTime_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 更新时间： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_lbFileUpdateTime_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lbFileUpdateTime_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 系统文件更新信息： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_lbHotFixes_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lbHotFixes_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 注册代码 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_lblCode_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lblCode_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 公司名称 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_lblCompany_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lblCompany_Text", resourceCulture);
			}
		}
		
		internal static string RES_STR_CONTROL_FrmAbout_lblCopyright_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lblCopyright_Text", resourceCulture);
			}
		}
		
		internal static string RES_STR_CONTROL_FrmAbout_lblProduct_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lblProduct_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 系统更新 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_lblVersion_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_lblVersion_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 关于 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmAbout_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmAbout_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 取消(&amp;C) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_btnCancel_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_btnCancel_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确定(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_btnOK_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_btnOK_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员编码： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_label1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_label1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 姓名： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_label2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_label2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 新密码(&amp;N)： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_label3_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_label3_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认密码(&amp;R)： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_label4_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_label4_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 Label 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_label6_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_label6_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 Label 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_label7_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_label7_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 修改密码 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmChangePwd_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmChangePwd_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 加载中… 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmLoading_label1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmLoading_label1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 启动中 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmLoading_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmLoading_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 取 消(&amp;C) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_btnCancel_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_btnCancel_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 修改密码(&amp;M) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_btnChangePwd_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_btnChangePwd_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确 认(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_btnOK_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_btnOK_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 记住操作员和密码 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_chkRememberMe_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_chkRememberMe_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 高级查询(F5) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_refOperator_Caption {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_refOperator_Caption", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 F5高级查询 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_refOperator_ToolTips {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_refOperator_ToolTips", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 高级查询(F5) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_refSquad_Caption {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_refSquad_Caption", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 F5高级查询 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_refSquad_ToolTips {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_refSquad_ToolTips", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 系统登录 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 密  码(&amp;P)： 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_frmLogin_txtPassword_Caption {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_frmLogin_txtPassword_Caption", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 取消(&amp;C) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_btnCancel_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_btnCancel_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 修改密码(&amp;M) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_btnChangePwd_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_btnChangePwd_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_btnLogin_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_btnLogin_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 退格 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_keyboardButton1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_keyboardButton1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 关闭 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_keyboardButton2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_keyboardButton2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 小写 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_keyboardButton3_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_keyboardButton3_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 空格 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_keyboardButton4_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_keyboardButton4_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 营业班:(&amp;T) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_label2_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_label2_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 密  码：(&amp;P) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_label3_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_label3_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员:(&amp;U) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_label4_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_label4_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 标签 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_lblVerName_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_lblVerName_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员登录 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmNewLogin_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmNewLogin_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 警告：本产品受版权法及国际公约保护，若未经合法授权而擅自复制本软件的全部或部分，将承担严厉的法律责任。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmWelcome_label1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmWelcome_label1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 标签 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FrmWelcome_lblVersion_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FrmWelcome_lblVersion_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 关于(&amp;A) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_aboutToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_aboutToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 业务功能菜单(&amp;B) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_bussinessMenuToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_bussinessMenuToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 备份数据库(&amp;U)... 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_databaseBackupToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_databaseBackupToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库维护(&amp;M) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_databaseMaintainToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_databaseMaintainToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库还原(&amp;R)... 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_databaseRestoreToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_databaseRestoreToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库工具(&amp;D) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_databaseToolsToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_databaseToolsToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 退出(&amp;X) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_exitToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_exitToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 帮助主题(&amp;H) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_helpContentToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_helpContentToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 帮助(&amp;H) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_helpToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_helpToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		internal static string RES_STR_CONTROL_MainWindow_helpWebToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_helpWebToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 主菜单 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_mainMenuStrip_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_mainMenuStrip_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 标准工具条 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_mainToolStrip_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_mainToolStrip_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 打全部补丁(&amp;P) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_menuItemReHotfix_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_menuItemReHotfix_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 功能设置(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_optionToolStripButton_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_optionToolStripButton_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 参数设置(&amp;S)... 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_optionToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_optionToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 重新登录(&amp;R)... 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_reLoginToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_reLoginToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 重置布局(&amp;R) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_resetLayoutToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_resetLayoutToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 Keybord 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_sbp_Keybord_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_sbp_Keybord_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 Operator 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_sbp_Operator_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_sbp_Operator_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 Squad 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_sbp_Squad_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_sbp_Squad_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 Status 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_sbp_Status_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_sbp_Status_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 显示文本和图标(&amp;A) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_showImageAndTextToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_showImageAndTextToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 显示图标(&amp;I) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_showImageToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_showImageToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 显示文本(&amp;X) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_showTextToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_showTextToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 状态栏(&amp;B) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_statusBarToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_statusBarToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 系统功能菜单(&amp;S) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_systemToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_systemToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 MainWindow 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 工具条(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_toolBarToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_toolBarToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 选项(&amp;T)... 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_toolsToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_toolsToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 刷新功能菜单 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_toolStripButton1_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_toolStripButton1_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 帮助 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_toolStripButtonHelp_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_toolStripButtonHelp_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 显示(&amp;V) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_MainWindow_viewToolStripMenuItem_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_MainWindow_viewToolStripMenuItem_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 取消(&amp;C) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_TestForm_btnCancel_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_TestForm_btnCancel_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 获取串口(&amp;G) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_TestForm_btnGet_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_TestForm_btnGet_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确定(&amp;O) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_TestForm_btnOK_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_TestForm_btnOK_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 设置串口(&amp;S) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_TestForm_btnSet_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_TestForm_btnSet_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 功能测试 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_TestForm_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_TestForm_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认是否要归档数据库吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0001 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认是否要重建索引吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0002 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认是否要检测碎片吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0003 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认是否要检测数据完整性吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0004 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确认是否要收缩数据库吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0005 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 详细 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0006 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 安全 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0007 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 快速 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0008 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作成功完成! 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0009 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 按日 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0010 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 按周 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0011 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 按双周 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0012 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 按月 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0013 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 按年 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0014 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 刷新中 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0015 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 刷新时出错 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0016 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 登录失败,只能设置管理员密码 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0017 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 配置有问题 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0018 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确定要退出当前零售管理系统吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0019 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 关于 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0020 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 尚未设置当前主硬盘位置，无法关闭主设备。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0021 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 重置中 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0022 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 导航栏图标变大变小请重启收银台。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0023 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 分销U8比对程序必须是WIN7或以上版本的操作系统 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0024 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 请设置WIN7或以上版本的操作系统比对密码 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0025 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 程序 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0026 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 当前任务进度 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0027 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 时间 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0028 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 是否真的要中止当前修复程序? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0029 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 尚未设置当前正确SQLServer数据库的账本，无法进行数据维护功能。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0030 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 未知 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0031 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 标准 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0032 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 批量 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0033 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 存储过程 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0034 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 未知错误 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0035 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库维护 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0036 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 确定要进行数据交换吗? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0037 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 检测数据库正确性 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0038 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 更新统计信息 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0039 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库归档 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0040 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 全部天 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0041 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 单天 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0042 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 年度 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0043 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 年度.月份 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0044 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 是否确定要排除[{0}]的数据? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0045 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 是否确定要删除日期小于等于[{0}]的数据? 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0046 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库还原 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0047 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 数据库备份 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0048 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 没有要操作的文件。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0049 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 存在文件错误。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0050 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 存在相关文件，无法删除当前所选日期之前的数据库。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0051 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 系统退出时错误 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0052 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员/密码不能为空 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0053 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 当前零售管理系统正在登录中，请稍候此窗口将自动关闭 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0054 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0054", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 操作员编码不存在 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0055 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 业务菜单 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0056 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 取消 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0057 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0057", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 密码修改成功 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0058 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0058", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 没有营业班可用，登录失败。  请重新登录。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0059 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0059", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 输入的密码不正确，登录失败。  请重新输入。 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0060 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0060", resourceCulture);
			}
		}
		
		/// <summary>
		///    几点关闭程序 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0061 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0061", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 班次信息已过期，不能登录，请退出重试 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0062 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0062", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 语言(&amp;L) 的本地化字符串。
		/// </summary>
		internal static string RES_STR_LABEL_LANGUAGE {
			get {
				return ResourceManager.GetString("RES_STR_LABEL_LANGUAGE", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 语言超市 的本地化字符串。
		/// </summary>
		internal static string RES_STR_TITLE_LANGUAGE {
			get {
				return ResourceManager.GetString("RES_STR_TITLE_LANGUAGE", resourceCulture);
			}
		}
	}
}
