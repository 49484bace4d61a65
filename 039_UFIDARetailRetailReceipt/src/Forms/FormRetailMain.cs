/*
 * Builds the full-screen retail receipt window. The constructor first loads a bill template XML
 * from the data path, then docks child panes around tabMain, and then binds the item data to the
 * grid and the item reference control. Template loading tries three copy strategies in turn, and
 * each one patches the item and VIP user-defined columns from database tables before the file is
 * loaded into xmlDoc. Shortcut clicks dispatch by reflection into RetailBillEvents or to an
 * external method, then refresh the totals, the sale-state icon and the focus. The header picture
 * paints the store name and bill date, and the status picture blinks while hovered.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos;
using UFIDA.Retail.RetailReceipt.Styles;
using UFIDA.Retail.Utility;
using UFIDA.Retail.RetailReceipt.Properties;
using System.Collections.Generic;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt.Forms {
	/// <summary>
	/// FormRetailMain 零售开单主窗体
	/// </summary>
	public partial class FormRetailMain : Form, IFontSetter {
		#region 变量
		ShortCutStyle shortCutStyle = new ShortCutStyle();
		public Dictionary<string, Image> ItemImageDic = new Dictionary<string, Image>();
		/// <summary>
		/// 当前模板的名称
		/// </summary>
		private string strTempleteName = "";

		/// <summary>
		/// xml文件
		/// </summary>
		public XmlDocument xmlDoc = new XmlDocument();
		public XmlDocument xmlDocmModel = new XmlDocument();
		/// <summary>
		/// 门店名称
		/// </summary>
		private string strStoreName = string.Empty;
		/// <summary>
		/// 绑定方法类
		/// </summary>
		private  RetailBillEvents objEvents = new RetailBillEvents();
		/// <summary>
		/// 网格
		/// </summary>
		private ItemData objItemData = new ItemData();
		/// <summary>
		/// GetXmlDocument points this at the template's Root/折扣 node and writes the working
		/// template path into it.
		/// </summary>
		private ModelDiscountInfo objMdlDisInfo = new ModelDiscountInfo();
		private ModelRetailVouch  objMdlRetailVouch = new ModelRetailVouch();
		private ModelPrint objModelPrint = new ModelPrint();

		private string fchrDealSuspendID = "";

		/// <summary>
		/// 字体管理
		/// </summary>
		private FontApplier fontManager;
		/// <summary>
		/// 停靠管理
		/// </summary>
		private Crownwood.DotNetMagic.Docking.DockingManager dockM;
		/// <summary>
		/// Docking windows returned when panes are added. InitControls sets their zone areas, and
		/// ShowItemPicker later widens wcItem.
		/// </summary>
		private Crownwood.DotNetMagic.Docking.Window wcShortCut;
		private Crownwood.DotNetMagic.Docking.Window wcDisplay;
		private Crownwood.DotNetMagic.Docking.Window wcItemPic;
		private Crownwood.DotNetMagic.Docking.Window wcItemRef;
		private Crownwood.DotNetMagic.Docking.Window wcItem;
		private Crownwood.DotNetMagic.Docking.Window wcVip;
		/// <summary>
		/// These are created in InitControls. The ItemData setter, the grid and total font
		/// properties and IniEntity all read them, so they are null until InitControls has run.
		/// </summary>
		private FormGrid formGrid;
		private FormDisplay formDisplay;
		private FormItemRef formItemRef;
		private FormItemButton formItemPicker;

		/// <summary>
		/// 小票打印开关
		/// </summary>
		bool printOnOff;
		/// <summary>
		/// The Load handler sets this and printOnOff from the same call, so both start equal.
		/// PrintOnOff can afterwards be changed on its own through its property.
		/// </summary>
		bool systemPrintOnOff;
		/// <summary>
		/// 折扣接口
		/// </summary>
		IDiscount objIDiscount;
		/// <summary>
		/// Cache that the RowIndex getter overwrites on every read.
		/// </summary>
		int currentRow;
		/// <summary>
		/// 副屏
		/// </summary>
		private ILineDisplayControlExt disPlayControl;
		UFIDA.Retail.Discount.ReturnType curReturnType;
		//临时零售日期
		static DateTime dtCurVouchDate ;

		/// <summary>
		/// A null bill date or store name font makes picStep5_Paint use its built-in bold 黑体 font.
		/// </summary>
		Font fontBillDate;
		Font fontShortCut;
		Font fontStoreName;
		Font fontTotal;
		#endregion

		#region 属性
		/// <summary>
		/// 小票打印:true表示打印；false表示不打印；
		/// </summary>
		public bool PrintOnOff
		{
			get { return printOnOff; }
			set { printOnOff = value; }
		}
		/// <summary>
		/// 系统打印开关
		/// </summary>
		public bool SystemPrintOnOff
		{
			get { return systemPrintOnOff; }
			set { systemPrintOnOff = value; }
		}
		/// <summary>
		/// 当前行
		/// </summary>
		public int RowIndex
		{
			// Returns 0 both when the first row is current and when no row is current.
			get
			{
				if (formGrid.myGridView.CurrentRow != null)
				{
					currentRow = formGrid.myGridView.CurrentRow.Index;
				}
				else
				{
					currentRow = 0;
				}
				return currentRow;
			}
		}
		/// <summary>
		/// ItemData类型的网格
		/// </summary>
		public ItemData ItemData
		{
			get { return objItemData; }
			// Rebinds the incoming object to this form's reference control and grid before storing
			// it, so a replaced ItemData always drives the same UI. formItemRef and formGrid must
			// already exist.
			set { value.RefControl = (URefControl)formItemRef.RefItem; value.ItemGridView = (DataGridView)formGrid.myGridView; objItemData = value; }
		}
		/// <summary>
		/// 网格标题行文本字体
		/// </summary>
		public Font FontGridCaption
		{
			// Reads and writes the grid's header style directly, so it only works after
			// InitControls has created formGrid.
			get { return formGrid.myGridView.ColumnHeadersDefaultCellStyle.Font; }
			set { formGrid.myGridView.ColumnHeadersDefaultCellStyle.Font = value; }
		}
		/// <summary>
		/// 网格交错行文本字体
		/// </summary>
		public Font FontGridAlternatingRow
		{
			get { return formGrid.myGridView.AlternatingRowsDefaultCellStyle.Font; }
			set { formGrid.myGridView.AlternatingRowsDefaultCellStyle.Font = value; }
		}
		/// <summary>
		/// 网格默认行文本字体
		/// </summary>
		public Font FontGridRow
		{
			get { return formGrid.myGridView.RowsDefaultCellStyle.Font; }
			set { formGrid.myGridView.RowsDefaultCellStyle.Font = value; }
		}
		/// <summary>
		/// 日期字体
		/// </summary>
		public Font FontBillDate
		{
			get { return fontBillDate; }
			// Refreshing picTitle raises its Paint handler, which redraws the date with the new
			// font.
			set { fontBillDate = value; picTitle.Refresh(); }
		}
		/// <summary>
		/// 快捷区字体
		/// </summary>
		public Font FontShortCut
		{
			get { return fontShortCut; }
			// Only stores the font; nothing is redrawn here.
			set { fontShortCut = value;; }
		}
		/// <summary>
		/// 门店名称字体
		/// </summary>
		public Font FontStoreName
		{
			get { return fontStoreName; }
			set { fontStoreName = value; picTitle.Refresh(); }
		}
		/// <summary>
		/// 汇总文本字体
		/// </summary>
		public Font FontTotal
		{
			// Forwarded to the summary pane's info control, which formDisplay holds.
			get { return  formDisplay.UCRetailInfo.TextFont; }
			set { formDisplay.UCRetailInfo.TextFont = value; }
		}
		#endregion

		#region 构造函数
		/// <summary>
		/// FormRetailMain的构造函数
		/// </summary>
		/// <param name="parentForm">父窗体</param>
		/// <param name="templateID">单据模版的编号</param>
		public FormRetailMain(Form parentForm, string templateID)
			: this() {
			// The order matters. InitControls hands xmlDoc to the grid, shortcut and display
			// panes, so the template must be loaded first. InitForm's IniEntity then uses
			// formItemRef and formGrid from InitControls.
			InitTemplete(templateID);
			InitControls();
			InitForm(templateID);
			tabMain.IDEPixelBorder = true;
			tabMain.IDEPixelArea = true;

		}

		/// <summary>
		/// 默认的构造函数
		/// </summary>
		public FormRetailMain() {
			// Builds only the designer controls and the localized texts. No template or panes
			// exist after this alone, so properties that touch formGrid or formDisplay would throw
			// NullReferenceException.
			InitializeComponent();
			ApplyUIText();
		}
		#endregion

		#region 初始化模版和基础界面
		/// <summary>
		/// 初始化xml文件模版
		/// </summary>
		/// <param name="templateID">单据模版的编号</param>
		private void InitTemplete(string templateID) {
			// strTempleName is the working template file, and strTempleteFile1 is the file that
			// overwrites it when it is outdated.
			string strTempleName = "单据_零售单模板";
			string strTempleteFile1 = "单据_零售单";
			xmlDoc = new XmlDocument();
			//根据新功能，强制更新开单模版
			try
			{
				#region
				// The path has the form DataPath\xml\Receipt\<name>.xml, and is then passed
				// through Tools.GetTemplateFileFullName.
				string strSysFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), strTempleName);
                strSysFile = Tools.GetTemplateFileFullName(strSysFile);
				if (File.Exists(strSysFile))
				{
					xmlDoc.Load(strSysFile);
					XmlNode xn = xmlDoc.SelectSingleNode("Root/单据功能描述区");
					if (xn != null)
					{
						// A working template whose 单据功能描述区 has no ModifyPos execute-function key
						// is overwritten from 单据_零售单.xml. xmlDoc is then reset so the outdated
						// content is not kept. If 单据功能描述区 itself is missing, nothing is copied.
						XmlNode node = xn.SelectSingleNode("功能键/执行功能[@名称='ModifyPos']");
						if (node == null)
						{
							string oldfile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), strTempleteFile1);
							File.Copy(oldfile, strSysFile, true);
							xmlDoc = new XmlDocument();
						}
					}

				}
				#endregion
			}
			catch (Exception e)
			{
				// Errors here are only logged; the three loading modes below still run.
				Logger.WriteLine("单据_零售单模板.xml不是最新版本，更新开单模版出现异常" + e.ToString());
			}
			//方式1-从单据临时xml模版读取，如不存在则从单据实体xml模版复制
			bool result = GetXmlDocument(templateID, 0);
			//方式2-从单据临时xml模版读取，将会覆盖掉原先零售临时模版
			if (!result)
			{
				// Mode 1 runs only when mode 0 threw somewhere inside GetXmlDocument.
				result = GetXmlDocument(templateID, 1);
			}
			//方式3-从单据实体xml模版复制，如单据临时xml模版存在则删除
			if (!result)
			{
				result = GetXmlDocument(templateID, 2);
			}
			// When all three modes fail, an error is shown, but construction still goes on to
			// InitControls with whatever xmlDoc holds.
			if (!result)
			{
				RetailMessageBox.ShowError(this, string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0048, strTempleName));
			}
		}
		/// <summary>
		/// 初始化窗体控件
		/// </summary>
		private void InitControls() {
			// panelTop and tabMain are given as the outer and inner controls, which set the bounds
			// for where the panes dock.
			dockM = new Crownwood.DotNetMagic.Docking.DockingManager(this, Crownwood.DotNetMagic.Common.VisualStyle.IDE);
			dockM.ActiveColor = Color.Green;
			dockM.OuterControl = panelTop;
			dockM.InnerControl = tabMain;

			// Each Content wraps one child form, and its DisplaySize starts from that form's
			// designed size.
			Crownwood.DotNetMagic.Docking.Content content1 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			formGrid = new FormGrid(xmlDoc);
			content1.Control = formGrid;
			content1.DisplaySize = content1.Control.Size;
			content1.Title = "数据网格";
			content1.FullTitle = "数据网格区";

			Crownwood.DotNetMagic.Docking.Content content2 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			content2.Control = new FormVIP();
			content2.DisplaySize = content2.Control.Size;
			content2.Title = "VIP";
			content2.FullTitle = "VIP信息区";

			Crownwood.DotNetMagic.Docking.Content content3 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			formItemPicker = new FormItemButton();
			content3.Control = formItemPicker;
			content3.DisplaySize = content2.Control.Size;
			content3.Title = "商品";
			content3.FullTitle = "商品选择区";

			Crownwood.DotNetMagic.Docking.Content content4 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			content4.Control = new FormShortCut(xmlDoc,this);
			content4.DisplaySize = content4.Control.Size;
			content4.Title = "快速入口";
			content4.FullTitle = "快速入口";

			Crownwood.DotNetMagic.Docking.Content content5 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			formDisplay = new FormDisplay(xmlDoc);
			content5.Control = formDisplay;
			content5.DisplaySize = content5.Control.Size;
			content5.Title = "汇总";
			content5.FullTitle = "汇总信息区";

			Crownwood.DotNetMagic.Docking.Content content6 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			FormItemPic itempic = new FormItemPic();
			content6.Control = itempic;
			content6.DisplaySize = content6.Control.Size;
			content6.Title = "图片";
			content6.FullTitle = "商品图片区";

			Crownwood.DotNetMagic.Docking.Content content7 = new Crownwood.DotNetMagic.Docking.Content(dockM);
			formItemRef = new FormItemRef();
			content7.Control = formItemRef;
			content7.DisplaySize = content7.Control.Size;
			content7.Title = "商品参照";
			content7.FullTitle = "商品参照区";

			// The shortcut pane is docked first. Inserting the summary at zone index 1 and then
			// the picture at index 0 gives that zone the order picture, shortcut, summary.
			dockM.Contents.Add(content4);
			dockM.Contents.Add(content5);
			dockM.Contents.Add(content6);
			dockM.Contents.Add(content7);
			wcShortCut = dockM.AddContentWithState(content4, Crownwood.DotNetMagic.Docking.State.DockBottom);
			wcDisplay = dockM.AddContentToZone(content5, wcShortCut.ParentZone, 1);
			//商品图片区
			wcItemPic = dockM.AddContentToZone(content6, wcShortCut.ParentZone, 0);
			wcItemPic.State = Crownwood.DotNetMagic.Docking.State.DockTop;
			//根据图片参数配置分配各区比例
			if (!Tools.GetBoolSysPara("IsItemPicDownload"))
			{
				wcShortCut.ZoneArea = 75;
				wcDisplay.ZoneArea = 25;
				wcItemPic.ZoneArea = 0;
			}
			else
			{
				wcShortCut.ZoneArea = 65;
				wcDisplay.ZoneArea = 25;
				wcItemPic.ZoneArea = 10;
			}

			// The item reference pane is docked below with the height of its control.
			wcItemRef = dockM.AddContentWithState(content7, Crownwood.DotNetMagic.Docking.State.DockBottom);
			wcItemRef.Height = content7.Control.Height;	

			dockM.Contents.Add(content3);
			wcItem = dockM.AddContentWithState(content3, Crownwood.DotNetMagic.Docking.State.DockBottom);

			// On non-touch installs the item button pane gets no space. On touch installs
			// ShowItemPicker later sets it to 100.
			if (!SysPara.GetBoolean("IsTouchPanel")) {
				wcItem.ZoneArea = 0;
			}
			dockM.Contents.Add(content2);
			wcVip = dockM.AddContentWithState(content2, Crownwood.DotNetMagic.Docking.State.DockBottom);
			// The VIP pane is docked, but its zone is hidden right away.
			wcVip.ParentZone.Visible = false;

		}
		/// <summary>
		/// 初始化窗体，显示方式
		/// </summary>
		private void InitForm(string templateID) {
			string strTempleName = "单据_零售单模板";
			// The form fills the primary screen's working area from its top-left corner. The
			// designer already removes the border.
			this.Width = Screen.PrimaryScreen.WorkingArea.Width;
			this.Height = Screen.PrimaryScreen.WorkingArea.Height;
			this.Location = new Point(0, 0);		

			//门店名称
			strStoreName = Tools.GetStringSysPara("StoreName");
			// The store name is the window title and is also the text that picStep5_Paint draws on
			// the header.
			Text = strStoreName;
			XmlDocument xDocument = xmlDoc;
			//对单据权限进行相关操作
			ValidOperator vo = new ValidOperator();
			vo.DocmModel = xDocument;
			vo.Operator();
			
			// IniEntity needs the grid and reference control from InitControls, and
			// ItemData.TemplateName is set only after it has bound them.
			IniLogo();
			InitStatus();

			IniEntity();
			ItemData.TemplateName = strTempleName;

			// Only administrators get the options menu item.
			if (SysPara.IsAdministrator()) {
				menuOption.Enabled = true;
			} else
				menuOption.Enabled = false;
			// Created last, with this form as the IFontSetter, because the grid and total font
			// properties it sets forward to panes that must already exist.
			fontManager = new FontApplier(xmlDoc, this);
		}
		/// <summary>
		/// 从xml模版文件中加载文档
		/// </summary>
		/// <param name="templateID">模版ID</param>
		/// <param name="errNum">加载模版文档的方式</param>
		private bool GetXmlDocument(string templateID,int errNum) {
			// destFile is the working template and srcFile is the file named by templateID. Mode 0
			// keeps an existing working file and copies only if it is missing. Mode 1 deletes it
			// and recopies from 单据_零售单临时模板, or from the templateID file if that is absent. Mode 2
			// deletes it and recopies from templateID. Any exception returns false, so
			// InitTemplete moves on to the next mode. For example, a malformed working file makes
			// Load throw in mode 0, and mode 1 then replaces it.
			string strTempleName = "单据_零售单模板";
			try {
                string destFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), strTempleName);
                destFile = Tools.GetTemplateFileFullName(destFile);
				string srcFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), templateID);
				if (errNum == 1) {
					if (File.Exists(destFile)) {
						File.Delete(destFile);
					}
					//重新从零售单临时模板中拷贝
                    srcFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), "单据_零售单临时模板");
                    srcFile = Tools.GetTemplateFileFullName(srcFile);
					if (File.Exists(srcFile)) {
						File.Copy(srcFile, destFile);
						// Both files' attributes are set to Normal, which clears read-only, so the
						// later Save calls on destFile can write.
						File.SetAttributes(destFile, FileAttributes.Normal);
						File.SetAttributes(srcFile, FileAttributes.Normal);
					} else {
						srcFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), templateID);
						File.Copy(srcFile, destFile);
						File.SetAttributes(destFile, FileAttributes.Normal);
						File.SetAttributes(srcFile, FileAttributes.Normal);
					}
				}
				if (errNum == 2) {
					if (File.Exists(destFile)) {
						File.Delete(destFile);
					}
					File.Copy(srcFile, destFile);
					File.SetAttributes(destFile, FileAttributes.Normal);
					File.SetAttributes(srcFile, FileAttributes.Normal);
				}
				// In mode 0 this is the only copy. In modes 1 and 2 the file was just created, so
				// this branch is skipped.
				if (!File.Exists(destFile)) {
					File.Copy(srcFile, destFile);
					File.SetAttributes(destFile, FileAttributes.Normal);
					File.SetAttributes(srcFile, FileAttributes.Normal);
				}
				//商品自定义项
				SetItemDefColumn(destFile);
				//vip自定义字段
				SetVIPFreeUsedColumn(destFile);
				// The columns are patched on disk before this Load, so xmlDoc sees the updated
				// captions and flags.
				xmlDoc.Load(destFile);

				//增加路径节点属性
				objMdlDisInfo.DisXmlNode = xmlDoc.SelectSingleNode("Root/折扣");
				// Records destFile in the 路径 attribute of the 现场折扣 entry on the discount node.
				objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "路径", destFile);

			} catch {
				return false;
			}
			return true;
		}

        /// <summary>
        /// A Load failure here propagates to GetXmlDocument and fails the current mode. A Save
        /// failure is swallowed, so loading goes on with the unpatched file.
        /// </summary>
        private void SetItemDefColumn(string templateFile)
        {
            XmlDocument xdoc = new XmlDocument();
            xdoc.Load(templateFile);
            //修改后的xmlDoc
            xdoc = SetItemDefColumn(xdoc);

            try
            {
                xdoc.Save(templateFile);
            }
            catch
            {
                return ;
            }

        }


		/// <summary>
		/// Returns the complement of GetItemDefTableColumn: item definitions that are unused or not
		/// in the input list. Any error yields an empty table, and the patch loop then finds no
		/// disabled matches.
		/// </summary>
		private DataTable GetNotItemDefTableColumn()
		{
			DataTable dt = new DataTable();
			try
			{
				//取DMP项目中设置的《非商品自定义项》值
				string strSelect = SysPara.GetSysPara("SysConn").ToString();
				string strSql = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 0 or fbitInputList=0) AND fchrClass='商品'";
				DataSet ds = SqlAccess.ExecuteDataset(strSelect, CommandType.Text, strSql);
				if (ds.Tables.Count > 0)
				{
					dt = ds.Tables[0];
				}
			}
			catch
			{
				dt = new DataTable();
			}
			return dt;
		}

        /// <summary>
        /// Changes the passed document in place and returns it. Every child of SingleItem needs
        /// MappingName and IsConfig attributes, or the attribute access throws.
        /// </summary>
        public XmlDocument SetItemDefColumn(XmlDocument itemDefColumnNode)
        {
            //开单实体区节点
            XmlNode nodeItem = itemDefColumnNode.SelectSingleNode("Root/开单实体区/SingleItem");
            //取DMP项目中设置的《商品自定义项》值
            DataTable dt = GetItemDefTableColumn();
            //取DMP项目中设置的《非商品自定义项》值
            DataTable dt1 = GetNotItemDefTableColumn();
            //网格标题列
            string column = "";
            //模版中是否配置此列
            bool isConfig = false;
            //模版中MappingName属性值
            string getMappingName = "fchritemcdef";
            //获取开单实体区中各节点MappingName属性
            string xmlMappingName = "";
            //是否配置
            bool configFlag = false;
            //模版中节点DBTable值
            string xmlDBTable = "";
            // Only children whose lowercased MappingName contains fchritemcdef are examined; the
            // exact match against the database name comes below.
            for (int xmlIndex = 0; xmlIndex < nodeItem.ChildNodes.Count; xmlIndex++)
            {
                xmlMappingName = nodeItem.ChildNodes[xmlIndex].Attributes["MappingName"].Value.ToLower();
                isConfig = Tools.GetBoolColumnValue(nodeItem.ChildNodes[xmlIndex].Attributes["IsConfig"].Value);
                configFlag = false;
                if (xmlMappingName.Contains(getMappingName))
                {//判断是否是商品自定义项

                    for (int col = 0; col < dt.Rows.Count; col++)
                    {
                        xmlDBTable = dt.Rows[col]["fchrDicDbName"].ToString().ToLower();
                        column = dt.Rows[col]["fchrItem"].ToString();
                        // An enabled definition only switches on a column that is not yet
                        // configured, and it takes fchrItem as the caption. For example,
                        // MappingName "fchrItemCDef1" with IsConfig "0" and a row
                        // ("FCHRITEMCDEF1", "颜色") gets Caption 颜色, IsConfig 1 and IsDisplay 1. An
                        // already configured column keeps its caption.
                        if (xmlDBTable.Equals(xmlMappingName) && !isConfig )
                        {
                            {
                                configFlag = true;
                                nodeItem.ChildNodes[xmlIndex].Attributes["Caption"].Value = column;
                                nodeItem.ChildNodes[xmlIndex].Attributes["IsConfig"].Value = "1";
                                nodeItem.ChildNodes[xmlIndex].Attributes["IsDisplay"].Value = "1";
                                break;
                            }
                        }
                    }
                    // When no enabled match applied, a configured column that matches a disabled
                    // definition is switched off by setting IsConfig and IsDisplay to 0.
                    if (!configFlag)
                    {
                        for (int arg = 0; arg < dt1.Rows.Count; arg++)
                        {
                            xmlDBTable = dt1.Rows[arg]["fchrDicDbName"].ToString().ToLower();
                            if (xmlDBTable.Equals(xmlMappingName))
                            {
                                if (isConfig)
                                {
                                    configFlag = true;
                                    nodeItem.ChildNodes[xmlIndex].Attributes["IsConfig"].Value = "0";
                                    nodeItem.ChildNodes[xmlIndex].Attributes["IsDisplay"].Value = "0";
                                    break;
                                }
                            }
                        }
                    }

                }
            }
            return itemDefColumnNode;
        }

		/// <summary>
		/// Item definitions that are both used and shown in the input list.
		/// </summary>
		private DataTable GetItemDefTableColumn()
		{
			DataTable dt = new DataTable();
			try
			{
				//取DMP项目中设置的《商品自定义项》值
				string strSelect = SysPara.GetSysPara("SysConn").ToString();
				string strSql = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 1) AND fbitInputList=1 AND fchrClass='商品'";
				DataSet ds = SqlAccess.ExecuteDataset(strSelect, CommandType.Text, strSql);
				if (ds.Tables.Count > 0)
				{
					dt = ds.Tables[0];
				}
			}
			catch
			{
				dt = new DataTable();
			}
			return dt;
		}

		/// <summary>
		/// VIP definitions filter only on fbitUsed = 1. GetNotVipFreeUsedColumn takes fbitUsed = 0,
		/// and neither checks the input-list flag.
		/// </summary>
		private DataTable GetVipFreeUsedColumn()
		{
			DataTable dt = new DataTable();
			try
			{
				//取DMP项目中设置的《vip自定义项》值
				string strSelect = SysPara.GetSysPara("SysConn").ToString();
				string strSql = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 1) AND fchrClass='VIP客户'";
				DataSet ds = SqlAccess.ExecuteDataset(strSelect, CommandType.Text, strSql);
				if (ds.Tables.Count > 0)
				{
					dt = ds.Tables[0];
				}
			}
			catch
			{
				dt = new DataTable();
			}
			return dt;
		}

		private DataTable GetNotVipFreeUsedColumn()
		{
			DataTable dt = new DataTable();
			try
			{
				//取DMP项目中设置的《非vip自定义项》值
				string strSelect = SysPara.GetSysPara("SysConn").ToString();
				string strSql = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 0) AND fchrClass='VIP客户'";
				DataSet ds = SqlAccess.ExecuteDataset(strSelect, CommandType.Text, strSql);
				if (ds.Tables.Count > 0)
				{
					dt = ds.Tables[0];
				}
			}
			catch
			{
				dt = new DataTable();
			}
			return dt;
		}

		/// <summary>
		/// Applies the same enable and disable rules as the item version to the children of
		/// Root/VipConsumer/BaseInfo whose MappingName contains fchrvipcusdefine, then saves the
		/// file back.
		/// </summary>
		private void SetVIPFreeUsedColumn(string templateFile)
		{
			XmlDocument xdoc = new XmlDocument();
			xdoc.Load(templateFile);
			//VIP节点
			XmlNode nodeVip = xdoc.SelectSingleNode("Root/VipConsumer/BaseInfo");
			//取DMP项目中设置的《vip自定义项》值
			DataTable dt = GetVipFreeUsedColumn();
			//取DMP项目中设置的《非vip自定义项》值
			DataTable dt1 = GetNotVipFreeUsedColumn();
			//网格标题列
			string column = "";
			//模版中是否配置此列
			bool isConfig = false;
			//模版中MappingName属性值
			string getMappingName = "fchrvipcusdefine";
			//获取VIP节点中各节点MappingName属性
			string xmlMappingName = "";
			//是否配置
			bool isConfigflag = false;
			//模版中节点DBTable值
			string xmlDBTable = "";
			for (int i = 0; i < nodeVip.ChildNodes.Count; i++)
			{
				xmlMappingName = nodeVip.ChildNodes[i].Attributes["MappingName"].Value.ToLower();
				isConfig = Tools.GetBoolColumnValue(nodeVip.ChildNodes[i].Attributes["IsConfig"].Value);
				isConfigflag = false;
				if (xmlMappingName.Contains(getMappingName))
				{
					for (int col = 0; col < dt.Rows.Count; col++)
					{
						xmlDBTable = dt.Rows[col]["fchrDicDbName"].ToString().ToLower();
						column = dt.Rows[col]["fchrItem"].ToString();
						if (xmlDBTable.Equals(xmlMappingName) && !isConfig)
						{
							isConfigflag = true;
							nodeVip.ChildNodes[i].Attributes["Caption"].Value = column;
							nodeVip.ChildNodes[i].Attributes["IsConfig"].Value = "1";
							nodeVip.ChildNodes[i].Attributes["IsDisplay"].Value = "1";
							break;
						}
					}
					if (!isConfigflag)
					{
						for (int arg = 0; arg < dt1.Rows.Count; arg++)
						{
							xmlDBTable = dt1.Rows[arg]["fchrDicDbName"].ToString().ToLower();
							if (xmlDBTable.Equals(xmlMappingName))
							{
								if (isConfig)
								{
									isConfigflag = true;
									nodeVip.ChildNodes[i].Attributes["IsConfig"].Value = "0";
									nodeVip.ChildNodes[i].Attributes["IsDisplay"].Value = "0";
									break;
								}
							}
						}
					}
				}
			}
			// A save failure leaves the file unpatched and is not reported.
			try
			{
				xdoc.Save(templateFile);
			}
			catch
			{
				return;
			}
		}

		/// <summary>
		/// 初始化门店Logo
		/// </summary>
		public void IniLogo() {
			// The default logo is used only when IsDefaultLogo is exactly "True", a case-sensitive
			// comparison. A CorpLogo node without that attribute throws.
			XmlNode xNode = xmlDoc.SelectSingleNode("Root/CorpLogo");
			string strIsDefaultLogo;
			if (xNode != null) {
				strIsDefaultLogo = xNode.Attributes["IsDefaultLogo"].Value;
				if (strIsDefaultLogo.Equals("True")) {
					picStep5.BackgroundImage = Resources.top_bg03;
					picStep5.Image = Resources.UFIDA;
					picStep5.Height = picStep5.Image.Height;
					picStep5.Width = picStep5.Image.Width;
					return;
				}
			}
			//自定义logo-高度应和picStep5的高度一致
			Image corpLogo = MakeLogoPic();
			// A missing or unreadable custom logo falls back to the default logo.
			if (corpLogo == null) {
				picStep5.BackgroundImage = Resources.top_bg03;
				picStep5.Image = Resources.UFIDA;
				picStep5.Height = picStep5.Image.Height;
				picStep5.Width = picStep5.Image.Width;
				return;
			}
			// Only the width changes, because MakeLogoPic already scaled the image to picStep5's
			// height.
			picStep5.Width = corpLogo.Width;
			picStep5.Image = corpLogo;
		}

		/// <summary>
		/// 制作Logo图片
		/// </summary>
		/// <returns></returns>
		private Image MakeLogoPic() {
			Image pic = null;
			// The path comes from DataPath uppercased, with every "DATA" replaced by "Images". For
			// example, "D:\Retail\Data" becomes "D:\RETAIL\Images\CorpLogo.jpg".
			string sFileName = Tools.GetStringSysPara("DataPath").ToUpper().Replace("DATA", "Images");
			sFileName = string.Format("{0}\\{1}.jpg", sFileName, "CorpLogo");
			try {
				if (!File.Exists(sFileName)) {
					return pic;
				}
				int iHeight = picStep5.Height;
				FileStream fs = new FileStream(sFileName, System.IO.FileMode.Open);
				Image img = System.Drawing.Image.FromStream(fs);
                // An image from Image.FromStream needs its stream open for its whole lifetime.
                // Cloning it first lets the stream be closed.
                Image img1 = img.Clone() as Image;
				fs.Close();
				int iPicHeight = iHeight;
				int iStart_x = 0;
				int iStart_y = 0;
				int iWidth = img1.Width;
				int iHeigh = img1.Height;
				// The width is scaled to keep the aspect ratio at the box height, with integer
				// division. For example, a 300x100 image at height 58 becomes 300*58/100 = 174
				// wide.
				int iPicWidth = img1.Width * iHeight / img1.Height;
				Bitmap outBmp = new Bitmap(iPicWidth, iPicHeight);//定义绘图区
				Graphics g = Graphics.FromImage(outBmp);
				g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;//设置高质量插补模式
				g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;//设置高质量，低速度呈现平滑程度                
				g.Clear(Color.Transparent);//将绘图区背景色设为透明
				g.DrawImage(img1,
					new Rectangle(0, 0, iPicWidth, iPicHeight),
					new Rectangle(iStart_x, iStart_y, iWidth, iHeigh),
					GraphicsUnit.Pixel);
				pic = outBmp;
			} catch {
				pic = null;
			}
			return pic;
		}

		/// <summary>
		/// 初始化状态栏信息
		/// </summary>
		private void InitStatus() {
			// The squad and operator parameter names are themselves read from resource strings
			// before being looked up.
			staSquad.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0032, Tools.GetStringSysPara(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0033));
			staOpertor.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0034, Tools.GetStringSysPara(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0035));
			staStoreType.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0036, Tools.GetStringSysPara("StoreType"));
			staNetwork.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0037, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0038);
		}

		/// <summary>
		/// 初始化商品实体
		/// </summary>
		private void IniEntity() {
			// Binds the item data to the template's entry area, the reference control and the
			// grid.
			objItemData.XmlItemNode = (XmlElement)xmlDoc.SelectSingleNode("Root/开单实体区");
			objItemData.RefControl = (URefControl)formItemRef.RefItem;
			objItemData.ItemGridView = (DataGridView)formGrid.myGridView;
			string strRevertTipHead = "单据_零售单消息提示";
			//加载网格默认配置属性
			XmlDocument xRevertTip;
			try {
				xRevertTip = new XmlDocument();
				xRevertTip = new XmlDocument();
				// The message file is read from DataPath without GetTemplateFileFullName. Only
				// XmlException is caught, and it returns before the discount engine is created,
				// which leaves objIDiscount null.
				string strSysFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), strRevertTipHead);
				xRevertTip.Load(strSysFile);
				objItemData.XmlRetailMessageBox = xRevertTip.DocumentElement;
			} catch (XmlException e) {
				RetailMessageBox.ShowError(this, string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0049, strRevertTipHead) + e.Message);
				return;
			}
			// Creates the discount factory by reflection from the UFIDA.Retail.Discount assembly,
			// then gets the IDiscount implementation from it.
			DiscountCreate objDiscountCreate = Activator.CreateInstance("UFIDA.Retail.Discount", "UFIDA.Retail.Discount.DiscountCreate").Unwrap() as DiscountCreate;
			objIDiscount = ((IDiscountCreate)objDiscountCreate).CreateDiscount();
		}
		/// <summary>
		/// 开单界面加载事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void FormRetailMain_Load(object sender, EventArgs e) {
			//如果启动时不初始化折扣数据会导致正常提示折扣数据不存在
			UFIDA.Retail.Discount.DiscountData.objVipDiscountLevel = null;

			//小票打印配置
			printOnOff = GetSystemPrintOnOff();
			// Both flags come from the same setting. The label's Tag mirrors the bool alongside
			// its text.
			systemPrintOnOff = GetSystemPrintOnOff();
			if (printOnOff) {
				staPrintStatu.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0040;
				staPrintStatu.Tag = true;
			} else {
				staPrintStatu.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0041;
				staPrintStatu.Tag = false;
			}
			staPrintStatu.ForeColor = Color.Black;
		}
		/// <summary>
		/// 系统打印开关
		/// </summary>
		/// <returns></returns>
		public bool GetSystemPrintOnOff() {
			bool printOnOff = false;
			// A ReceiveMethod of 2 selects the gathering-voucher print setting; every other value
			// selects the retail-voucher one.
			if (Tools.GetIntSysPara("ReceiveMethod").Equals(2)) {
				printOnOff = Tools.GetBoolSysPara("GatheringVouchPrintAfterSave");
			} else {
				printOnOff = Tools.GetBoolSysPara("RetailVouchPrintAfterSave");
			}
			return printOnOff;
		}

		/// <summary>
		/// 开单界面Shown事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void FormRetailMain_Shown(object sender, EventArgs e) {
			// On touch panels this starts backgroundWorker1 and shows the keyboard label. Every
			// case then focuses the item reference and brings the form to the front.
			if (SysPara.GetBoolean("IsTouchPanel")) {
                //中文显示需要单独线程加载
				backgroundWorker1.RunWorkerAsync();
				staKeybord.Visible = true;
			}
			SetRefItemFocus();
			BringToFront();
		}
		/// <summary>
		/// 快捷区点击事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		public void myShortCut_Click(object sender, EventArgs e) {
			// The sender must be a UControlShortCutNew, or the cast throws.
			UControlShortCutNew uContorShortcut = (UControlShortCutNew)sender;
			XmlNode nodeShortCut = uContorShortcut.Node;
			myShortCut_ShortCutClick(nodeShortCut);
		}
		/// <summary>
		/// 快捷区点击事件
		/// </summary>
		/// <param name="node"></param>
		public void myShortCut_ShortCutClick(XmlNode node) {
			// Only nodes with exactly one child, the function element, act. Hidden nodes and nodes
			// whose condition fails are ignored. Internal commands go to CallFunction by their 名称
			// and 标识; others go to RetailBillEvents.ExternalMethod. Afterwards the totals, state
			// icon and focus are refreshed, so the internal path refreshes twice because
			// CallFunction already does.
			if (node.ChildNodes.Count == 1) {
				bool isDisplay = Tools.GetBoolColumnValue(node.Attributes["IsDisplay"].Value);
				bool isVisible = CommonOperator.Condition(node, true);
				//增加isDisplay，因为易销宝快捷区配置
				if (!isDisplay || !isVisible) {
					return;
				}
				XmlElement node2 = node.ChildNodes[0] as XmlElement;
				string strName = Tools.GetStringAttribute(node2,"名称");
				 string strMark = Tools.GetStringAttribute( node2,"标识");
				bool isInternalCommand = Tools.GetBoolAttribute( node2,"内部命令");
				if (isInternalCommand) {
					CallFunction(strName, strMark);
				} else {
					objEvents.ExternalMethod(node2);
				}
				SetStateDiplayTotal();
				ShowRetailInfo();
				SetRefItemFocus();
			}
		}
		/// <summary>
		/// 商品信息引用控件最后数据
		/// </summary>
		private void ShowRetailInfo() {
			int rowIndex = RowIndex;
			// An index equal to the item count is the empty entry row past the last item; there
			// the reference name and ID are cleared.
			if (rowIndex.Equals(ItemData.Count) || rowIndex < 0) {
				formItemRef.RefItem.RefName = "";
				formItemRef.RefItem.RefID = "";
			}
		}
		/// <summary>
		/// 计时器事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void timerForPic_Tick(object sender, EventArgs e) {
			// Runs every 300 ms while hovered and swaps each base image with its partner: 11/21,
			// 31/41, 71/81, 91/101 and 111/121. Any other Tag leaves the image as it is.
			// MouseLeave stops the timer and SetState restores the base image.
			string strPicNo = picStatus.Tag.ToString();
			switch (strPicNo) {
				case "Step11":
					picStatus.Image = Resources.Step21;
					picStatus.Tag = "Step21";
					break;
				case "Step21":
					picStatus.Image = Resources.Step11;
					picStatus.Tag = "Step11";
					break;
				case "Step31":
					picStatus.Image = Resources.Step41;
					picStatus.Tag = "Step41";
					break;
				case "Step41":
					picStatus.Image = Resources.Step31;
					picStatus.Tag = "Step31";
					break;
				case "Step71":
					picStatus.Image = Resources.Step81;
					picStatus.Tag = "Step81";
					break;
				case "Step81":
					picStatus.Image = Resources.Step71;
					picStatus.Tag = "Step71";
					break;
				case "Step91":
					picStatus.Image = Resources.Step101;
					picStatus.Tag = "Step101";
					break;
				case "Step101":
					picStatus.Image = Resources.Step91;
					picStatus.Tag = "Step91";
					break;
				case "Step111":
					picStatus.Image = Resources.Step121;
					picStatus.Tag = "Step121";
					break;
				case "Step121":
					picStatus.Image = Resources.Step111;
					picStatus.Tag = "Step111";
					break;
			}
		}
		/// <summary>
		/// 设置售卖状态
		/// </summary>
		public void SetState() {
			// The picker's sell state always mirrors PresellState.
			if (formItemPicker != null) {
				formItemPicker.SellState = ItemData.PresellState;
			}
			//1提货状态
			if (objItemData.PresellState > 0) {
				// PresellState 1–2 shows Step71, 3–4 shows Step91 and 5–6 shows Step111. Values
				// above 6 leave the image unchanged. Zero or less falls through to sale or return
				// according to IsSaleState. Each Tag is a base name that the timer knows how to
				// toggle.
				switch (objItemData.PresellState) {
					case 1:		//3下整单预约-提货模式
					case 2:		//4下单行预约-提货模式
						picStatus.Image = Resources.Step71;
						picStatus.Tag = "Step71";
						break;
					case 3:		//1下整单预约-消费模式
					case 4:		//2下单行预约-消费模式
						picStatus.Image = Resources.Step91;
						picStatus.Tag = "Step91";
						break;
					case 5:		//5下整单预约-开卡模式
					case 6:		//6下单行预约-开卡模式
						picStatus.Image = Resources.Step111;
						picStatus.Tag = "Step111";
						break;
				}
			} else if (ItemData.IsSaleState) {
				//0销售状态
				picStatus.Image = Resources.Step11;
				picStatus.Tag = "Step11";
			} else {
				//2退货状态
				picStatus.Image = Resources.Step31;
				picStatus.Tag = "Step31";
			}
		}
		
		/// <summary>
		/// 显示汇总
		/// </summary>
		public void DiplayTotal() {
			// DataTotals recomputes the sums first, so the four values copied below are current.
			objItemData.DataTotals();
			formDisplay.UCRetailInfo.Quantity = objItemData.QuantityTotal;
			formDisplay.UCRetailInfo.Money = objItemData.FactSellMoneyTotal;
			
			formDisplay.UCRetailInfo.TotalMoney = objItemData.AccountReceivableTotal;
			formDisplay.UCRetailInfo.DiscountMoney = objItemData.DiscountMoneyTotal;
		}
		/// <summary>
		/// 设置售卖状态，显示汇总
		/// </summary>
		public void SetStateDiplayTotal() {
			DiplayTotal();
			SetState();
		}
		/// <summary>
		/// 商品信息引用控件获取焦点
		/// </summary>
		public void SetRefItemFocus() {
			// On the empty entry row the reference is cleared. Selecting all of its text
			// afterwards lets the next typed or scanned code replace it.
			if (RowIndex.Equals(ItemData.Count)) {
				formItemRef.RefItem.Clear();
			}
			formItemRef.RefItem.Select();
			formItemRef.RefItem.Focus();
			formItemRef.RefItem.TextBox.TextBox.SelectAll();
		}
		/// <summary>
		/// 调用方法
		/// </summary>
		/// <param name="funcName"></param>
		/// <param name="strDiscountTag"></param>
		private void CallFunction(string funcName, string strDiscountTag) {
			// An empty name returns before the final refresh.
			if (funcName == "") {
				return;
			}
			try {
			
				// Finds an instance method of any visibility by exact name. An overloaded name
				// makes GetMethod throw AmbiguousMatchException, which the catch below turns into
				// a warning.
				MethodInfo objMInfo = objEvents.GetType().GetMethod(funcName, BindingFlags.Instance 
					| BindingFlags.Public| BindingFlags.NonPublic );
      
				if (objMInfo == null) {
					RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0042, funcName));
				} else {
					// An empty tag invokes the method with no arguments, and any other tag passes
					// it as the only argument. A method whose parameter count does not match
					// throws, and the catch below reports it.
					if (strDiscountTag.Equals("")) {
						objMInfo.Invoke(objEvents, null);
					} else {
						object[] parameters = new object[1];
						parameters[0] = strDiscountTag;
						objMInfo.Invoke(objEvents, parameters);
					}
				}
			} catch (Exception e) {
				// Invoke wraps the method's own exceptions in TargetInvocationException, so the
				// inner message is shown when there is one.
				string message = e.Message;
				if (e.InnerException != null && !string.IsNullOrEmpty(e.InnerException.Message)) {
					message = e.InnerException.Message;
				}
				RetailMessageBox.ShowWarning(message);
			}
			// Runs even after a failed call, so the totals and state icon always reflect the
			// current data.
			SetStateDiplayTotal();
		}
		#endregion

		#region 图片闪烁
		/// <summary>
		/// Title界面，绘制画面
		/// </summary>
		private void picStep5_Paint(object sender, PaintEventArgs e) {
			// Handles picTitle's Paint. The store name is drawn in royal blue at (width/46,
			// height/5); at the designed 359x58 size that is (7, 11).
			int picWidth = picTitle.Width;
			int picHeight = picTitle.Height;
			Graphics g = e.Graphics;
			Font fontTitle = new Font("黑体", 20, FontStyle.Bold, GraphicsUnit.Pixel);
			SizeF sizeTitle = g.MeasureString(strStoreName, fontTitle);
			g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
			if (fontStoreName != null) {
				fontTitle = fontStoreName;
			}
			g.DrawString(strStoreName, fontTitle, new SolidBrush(Color.RoyalBlue), picWidth / 46, picHeight / 5);
			//显示屏和默认像素有关
			int iWidth = Screen.PrimaryScreen.WorkingArea.Width;
			int iFontSize;
			// The date font size follows the screen working width: up to 800 gives 10 px, up to
			// 1024 gives 12 px, otherwise 15 px. A set fontBillDate overrides it.
			if (iWidth <= 800) {
				iFontSize = 10;
			} else if (iWidth <= 1024) {
				iFontSize = 12;
			} else {
				iFontSize = 15;
			}
			fontTitle = new Font("黑体", iFontSize, FontStyle.Bold, GraphicsUnit.Pixel);
			if (fontBillDate != null) {
				fontTitle = fontBillDate;
			}
			// Only the part of the formatted date before the first space is kept, and the current
			// culture's weekday name is appended.
			sizeTitle = g.MeasureString("单据日期：" + objItemData.RepairBillDate.ToString(SysPara.FormatDateTime()).Split(" ".ToCharArray())[0], fontTitle);
			g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            string weekday = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(objItemData.RepairBillDate.DayOfWeek);
			// Black is used when IsRepairBill is set and blue otherwise. The date sits at
			// (width/32, height*7/10), which is (11, 40) at 359x58.
			if (objItemData.IsRepairBill) {
				g.DrawString("当前单据日期：" + objItemData.RepairBillDate.ToString(SysPara.FormatDateTime()).Split(" ".ToCharArray())[0]  + " " + weekday, fontTitle, new SolidBrush(Color.Black), picWidth / 32, picHeight * 7 / 10);
			} else {
				g.DrawString("当前单据日期：" + objItemData.RepairBillDate.ToString(SysPara.FormatDateTime()).Split(" ".ToCharArray())[0] + " " + weekday, fontTitle, new SolidBrush(Color.Blue), picWidth / 32, picHeight * 7 / 10);
			}
			g = null;
		}
		/// <summary>
		/// 鼠标进入picStatus事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void picStep1_MouseEnter(object sender, EventArgs e) {
			// Starts the 300 ms blink handled by timerForPic_Tick.
			timerForPic.Start();
		}
		/// <summary>
		/// 鼠标离开picStatus事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void picStatus_MouseLeave(object sender, EventArgs e) {
			// Detaches the menu and lets SetState put back the non-blinking image for the current
			// state.
			timerForPic.Stop();
			picStatus.ContextMenuStrip = null;
			SetState();
		}
		/// <summary>
		/// 鼠标按下picStatus事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void picStatus_MouseDown(object sender, MouseEventArgs e) {
			// Only the left button attaches myMenu and shows it at the picture's centre.
			if (e.Button == MouseButtons.Left) {
				picStatus.ContextMenuStrip = myMenu;
				myMenu.Show(picStatus, picStatus.Size.Width / 2, picStatus.Height / 2);
			}
		}
		#endregion

		#region 商品参照
		//商品缓存数据
		private DataSet objDsTypeItem;
		//回调方法
		CallBack resultCallBack;

		/// <summary>
		/// 获取商品参照信息方法信息
		/// </summary>
		/// <returns></returns>
		private void dowith() {
			//预约下单-首次开单同步商品参照
			objDsTypeItem = GetTypeAndAllItem();
			// resultCallBack is called from the loader thread, after the data has been read, and
			// closes the waiting dialog.
			if (resultCallBack != null)
				resultCallBack();
		}
		#endregion
		/// <summary>
		/// 提取商品参照信息
		/// </summary>
		private DataSet GetTypeAndAllItem() {
			// Runs two queries in one batch. The first returns all item types in order. The second
			// returns the active, saleable items with a pinyin code from dbo.f_GetPy, limited to
			// items with ftinItemModel > 0 unless the IsPoolEnabled setting is 1. Errors are
			// logged, and an empty DataSet is returned.
			DataSet dSet = new DataSet();
			try {
				StringBuilder goodsRef = new StringBuilder();

				goodsRef.Append(" SELECT * FROM ItemType WITH(NOLOCK) ORDER BY fchrItemType;");

				goodsRef.Append(" SELECT ftinItemModel,fchrItemType,a.fchrItemID,fchrItemCode,fchrAddCode,fchrItemName,fchrQuarter,fchrSpec,fchrYear,fbitSpecial,fintValidDays,fchrProducingArea,flotQuotePrice,dbo.f_GetPy(fchrItemName) as fchrPYCode");
				goodsRef.Append(" FROM Item a WITH(NOLOCK) INNER JOIN ItemType b ON a.fchrItemTypeID = b.fchrItemTypeID WHERE fbitNoUsed=0 AND fbitCanSale=1 AND ((SELECT TOP 1 fchrValue FROM setting WHERE fchrcode='IsPoolEnabled')=1 OR ftinItemModel >0) ORDER By b.fchrItemType,fchrItemName;");

				dSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, goodsRef.ToString());
			} catch (Exception e) {
				Logger.Write(e.ToString());
			}
			return dSet;
		}

		/// <summary>
		/// dowork
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e) {

			// Reporting 1 is the only value backgroundWorker1_ProgressChanged acts on.
			backgroundWorker1.ReportProgress(1);
		}

		private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) {
		}

		/// <summary>
		/// 等待界面
		/// </summary>

		PictureBox picAnimation;
		/// <summary>
		/// Builds a borderless white dialog with white as its transparency key, so only the 190x14
		/// loader image shows, centred. When the dialog is shown, the callback is set to close it
		/// and a thread runs dowith. ShowDialog blocks until that close. After that, touch panels
		/// get the item button pane, and the reference regains focus.
		/// </summary>
		private void backgroundWorker1_ProgressChanged(object sender, ProgressChangedEventArgs e) {
			if (e.ProgressPercentage == 1) {
				//添加模态对话框显示等待过程
				var dlg = new System.Windows.Forms.Form();
				dlg.ShowInTaskbar = false;
				dlg.TransparencyKey = Color.White;
				dlg.BackColor = Color.White;
				dlg.FormBorderStyle = FormBorderStyle.None;
				dlg.Shown += delegate(object s, EventArgs se) {
					resultCallBack = () => {
						if (dlg != null && !dlg.IsDisposed)
							dlg.Close();
					};
					ThreadStart childref = new ThreadStart(dowith);
					Thread thisThread = new Thread(childref);
					thisThread.Start();
				};
				this.picAnimation = new System.Windows.Forms.PictureBox();
				picAnimation.Size = new System.Drawing.Size(190, 14);
				picAnimation.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.Loader0;
				picAnimation.BorderStyle = System.Windows.Forms.BorderStyle.None;
				picAnimation.Location = new System.Drawing.Point(0, 0);

				dlg.Size = picAnimation.Size;
				dlg.StartPosition = FormStartPosition.CenterScreen;
				dlg.Controls.Add(picAnimation);
				
				picAnimation.Show();
				dlg.ShowDialog();

				if (SysPara.GetBoolean("IsTouchPanel")) {
					Application.DoEvents();
					ShowItemPicker();
				}
				SetRefItemFocus();
			}
		}

		/// <summary>
		/// 显示商品按钮
		/// </summary>
		public void ShowItemPicker() {
			// 100 gives the item button pane space after InitControls set it to 0 on non-touch
			// installs.
			wcItem.ZoneArea = 100;
		}

		/// <summary>
		/// Replaces the designer texts with resource strings. InitStatus and the Load handler later
		/// overwrite some of these labels.
		/// </summary>
		private void ApplyUIText() {
			staKeybord.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_staKeybord_Text;
			staSquad.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_staSquad_Text;
			staOpertor.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_staOpertor_Text;
			staStoreType.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_staStoreType_Text;
			staPrintStatu.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_staPrintStatu_Text;
			staNetwork.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_staNetwork_Text;
			toolStripStatusLabel5.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_toolStripStatusLabel5_Text;
			menuOption.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_menuOption_Text;
			menuHelp.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_menuHelp_Text;
			menuItemMin.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_menuItemMin_Text;
			menuClose.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetailMain_menuClose_Text;
		}

        /// <summary>
        /// The delegate type of resultCallBack, which takes no arguments.
        /// </summary>
        private delegate void CallBack();
    }
}
