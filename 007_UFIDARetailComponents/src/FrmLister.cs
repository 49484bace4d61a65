/*
 * Shows a paged grid list driven by an XML template. InitForm loads the template file named after
 * the list ID and lets an optional ConfigDocument handler replace it. It then reads caption,
 * paging, key, load-on-open and checkbox settings from the root attributes and hands the document
 * to Init, which builds the controls, and to a print model. ExecuteQuery sends a paging request to
 * SQLSource, can swap in one-shot custom data, can append a detail table when the toolbar has a
 * view control, and binds the result to Init.ListGrid through reflection. Edit, show, delete and
 * query actions go to HandleEvent or a frmQuery dialog, and editing reruns the query.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data.SqlClient;

using System.Reflection;
using System.Xml;
using System.Data;

using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Common;
using AppContext = UFIDA.Retail.Common.AppContext;
using Infragistics.Win.UltraWinGrid;
using UFIDA.U8.Portal.Controls;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// frmList 的摘要说明。菜用GridManage管理模块获取数据生成的Grid列表窗体，有查询、增加、编辑、删除等操作。动作由MenuOperation菜单或工具条的按钮触发，
	/// 具体执行动作单凭Grid的Attribute中的属性指定，动作可以是EditVoucher或是DeleteVoucher两种。
	/// </summary>
	public class FrmLister : FrmBase
	{
        private IContainer components = null;

        /// <summary>
        /// Template loaded by InitForm; ClickInitButton reads its InitButtonName attribute later,
        /// so InitForm must have succeeded before that call.
        /// </summary>
        XmlDocument configDocument = null;
        XmlElement m_elListRefInitXML = null;  //  查询参照相关数据结点

        /// <summary>
        /// Extra condition placed in the ParentCondition attribute of each ExecuteQuery request;
        /// while null, the request sends " 1=1 " instead.
        /// </summary>
        private string _parentCondition = null;
        private Form mainForm;
        #region Private Attribute

        string sListMainID = "";//模板ID
        string sStatusID = "";//状态ID
        string sMainID = "";//子窗口模板ID
        string sDataSourceLink = String.Empty;			//sDataSourceLink 在GridManage节的SQLHandler中定义
        string sSql = "";							//定义列表获取的SQL语句
        string sDefaultWhere = "";						//默认Where条件
        string sOrderBy = "";							//定义排序的字段
        string sPrimaryKey = "";						//定义排序的主键
        private string sMainTableName = String.Empty;	//列表主表名
        private string sMainPrimaryKey = String.Empty;  //列表主表主键
        /// <summary>
        /// Rows per page; InitForm replaces it with the template's PageSize attribute, and it is
        /// sent with every ExecuteQuery request.
        /// </summary>
        int iPageSize = 20;								//定义每页的记录数

        ValueControls valueControls = new ValueControls();
        private string m_sReturnIDs = "";

        private BaseProcess Process = new BaseProcess();

        #endregion
        /// <summary>
        ///  构造函数。
        /// </summary>
        /// <param name="MainForm">调用列表窗口的窗体指针. </param>
        /// <param name="ListMainID">列表定义XML文件名. </param>
        
        public FrmLister(Form MainForm, string ListMainID) : base(MainForm, ListMainID)
        {
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            // The grid is reached by late binding, so any grid type with a settable PageSize
            // property works; a grid without one makes InvokeMember throw MissingMethodException
            // out of the constructor.
            this.Init.ListGrid.GetType().InvokeMember("PageSize", BindingFlags.SetProperty, null, this.Init.ListGrid, new Object[] { PageSize });
        }

        #region Relative Property

        public string ParentCondition
        {
            get 
            {
                return _parentCondition;
            }
            set 
            {
                _parentCondition = value;
            }
        }

        public Form MainForm
        {
            get
            {
                return mainForm;
            }
            set
            {
                mainForm = value;
            }
        }

        public string MainTableName
        {
            get { return sMainTableName; }
			set { sMainTableName = value; }
		}

		public string MainPrimaryKey
		{
			get { return sMainPrimaryKey; }
			set { sMainPrimaryKey = value; }
		}

		/// <summary>
		/// 标识载入窗体时是否显示列表数据 
		/// </summary>
        private bool _bListDataOnLoad;
		public bool ListDataOnLoad
		{
			get { return _bListDataOnLoad; }
			set { _bListDataOnLoad = value; }
		}

		/// <summary>
		/// DefaultWhere 默认定义的Where条件
		/// </summary>

		public string DefaultWhere
		{
			get { return sDefaultWhere; }
			set { sDefaultWhere = value; }
		}

		/// <summary>
		/// sSql 定义列表的SQL语句
		/// </summary>
		public string Sql
		{
			get{ return sSql; }
			set{ sSql = value; }
		}

		/// <summary>
		/// OrderBy 定义排序的字段
		/// </summary>
		public string OrderBy
		{
			get{ return sOrderBy; }
			set{ sOrderBy = value; }
		}
        public XmlElement ListRefInitXML
        {
            get { return m_elListRefInitXML; }
            set { m_elListRefInitXML = value; }
        }

		/// <summary>
		/// FormMainID 定义当前窗口随管理模块更新数据之后要上调的窗口ID
		/// </summary>
		public string FormMainID
		{
			get{ return sMainID; }
			set{ sMainID = value; }
		}
        /// <summary>
        /// 定义排序的主键
        /// </summary>
        public new string PrimaryKey
        {
            get { return sPrimaryKey; }
            set{ sPrimaryKey = value; }
        }
        public string TemplateID
        {
            get { return sTemplateID; }
            set { sTemplateID = value; }
        }

        /// <summary>
        /// 查询出的结果集（供查询参照窗口使用）
        /// </summary>
        public string ReturnIDs
        {
            get { return m_sReturnIDs; }
            set { m_sReturnIDs = value; }
        }

        /// <summary>
        /// 列表的每页显示的数据行数
        /// </summary>
        public int PageSize
        {
            get { return iPageSize; }
            set { iPageSize = value; }
        }

        #endregion

        /// <summary>
        /// Loads and applies the list template; a false return, after a message has been shown,
        /// means the form could not be set up.
        /// </summary>
        protected override bool InitForm(Form MainForm, string ListMainID)
        {
            sStatusID = "1";
            mainForm = MainForm;
            DataSet dContext = new DataSet();

            string strInput = "<Root TemplateID='" + ListMainID + "' StatusID='" + sStatusID + "' />";
            sListMainID = ListMainID;
            sTemplateID = TemplateID;

            configDocument=new XmlDocument();
            try
            {
                // For a list ID of X the file is DataPath\xml\Receipt\X.xml, with DataPath taken
                // from the system parameters.
                string strConfigFile = SysPara.GetSysPara("DataPath")+"\\xml\\Receipt\\" + sListMainID + ".xml";

                configDocument = Tools.LoadXml(strConfigFile,true);

                // An optional ConfigDocument child names a handler that receives the loaded
                // document and must return the XmlDocument to use; any other result shows an error
                // and aborts initialisation.
                XmlNode configNode = configDocument.DocumentElement.SelectSingleNode("ConfigDocument");
                if (configNode != null)
                {
                    object objConfigDocument = HandleEventHelper.CallMethod(configNode, new object[] { configDocument });
                    XmlDocument newConfigDocument = objConfigDocument as XmlDocument;
                    if (newConfigDocument == null)
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        return false;
                    }
                    else
                    {
                        configDocument = newConfigDocument;
                    }
                }
            }
            catch (XmlException xEx)
            {
                // Only malformed XML is reported here, with the list ID and parser message; other
                // exceptions from loading or from the handler leave this method uncaught.
                RetailMessageBox.ShowError(String.Format(UFIDA_Retail_Components.RES_STR_INFO_0237, sListMainID, xEx.Message));
                return false;
            }
            // The root is stamped with the list ID and status "1" before Init reads the document,
            // so every control built from it sees the same template ID.
            configDocument.DocumentElement.SetAttribute("TemplateID", sListMainID);
            configDocument.DocumentElement.SetAttribute("AddOrLookup", sStatusID);
            this.Text = configDocument.DocumentElement.GetAttribute("Caption");
            sDataSourceLinkID = configDocument.DocumentElement.GetAttribute("DataSourceLink");
            iPageSize = Tools.GetIntAttribute(configDocument.DocumentElement, "PageSize");
            sPrimaryKey = Tools.GetStringAttribute(configDocument.DocumentElement, "PrimaryKey");
            sMainTableName = Tools.GetStringAttribute(configDocument.DocumentElement, "MainTableName");
            sMainPrimaryKey = Tools.GetStringAttribute(configDocument.DocumentElement, "MainPrimaryKey");
            string strListDataOnLoad = Tools.GetStringAttribute(configDocument.DocumentElement, "ListDataOnLoad");
            // A missing or empty ListDataOnLoad attribute means no query on load; otherwise
            // Convert.ToBoolean accepts only True or False in any letter case, and other text
            // throws FormatException out of InitForm because this step is outside the try block.
            if ((strListDataOnLoad == null)||(strListDataOnLoad.Length <= 0))
            {
                _bListDataOnLoad = false;
            }
            else
            {
                _bListDataOnLoad = Convert.ToBoolean(strListDataOnLoad);
            }

            // Unlike ListDataOnLoad, an unparseable ShowCheckBox value falls back to false inside
            // SetShowCheckBox instead of throwing.
            SetShowCheckBox(Tools.GetStringAttribute(configDocument.DocumentElement, "ShowCheckBox"));


            // Init builds the controls from the "Main" section of the document; Init.MainForm is
            // then pointed at this list form, not at the calling form kept in mainForm.
            this.Init = new Init(mainForm, this, configDocument);
            this.Init.LineHeight = 10;
            this.Init.MainForm = this;
            this.Init.BuildForm("Main");
            //初始化打印模块
            printModel = new PrintModel();
            printModel.XsltFile = Tools.GetStringAttribute(configDocument.DocumentElement,"PrintXsl");
            printModel.TemplateFile = Tools.GetStringAttribute(configDocument.DocumentElement, "PrintTemplate");
            printModel.PrintType = Tools.GetStringAttribute(configDocument.DocumentElement, "PrintType");
            printModel.PrintWidth = this.Init.PrintColumnWidth;
            // The print grid prefers Init.DGrid; the ListGrid fallback is cast with as, so a list
            // grid that is not an ExUltraGrid leaves DataGrid null.
            if ( this.Init.DGrid != null )
            {
                printModel.DataGrid = this.Init.DGrid;
            }
            else if ( this.Init.ListGrid != null )
            {
                printModel.DataGrid = this.Init.ListGrid as ExUltraGrid;
            }
            printModel.PrintForm = this;
            printProcess = new PrintProcess(printModel);
            return true;
        }

        /// <summary>
        /// 执行初始化按钮，用于查询窗口的查询按钮触发操作
        /// </summary>
        public void ClickInitButton()
        {
            //点击初始化按钮
            XmlElement root=configDocument.DocumentElement;
            // Returns quietly when there is no root or the template names no init button.
            if ( root==null )
                return;
            if ( root.Attributes["InitButtonName"]==null )
                return;
            string strInitButtonName=root.Attributes["InitButtonName"].Value;
            Button btn = HandleEventHelper.GetControlByName(strInitButtonName, this) as Button;
            if (btn != null)
            {
                // The button is pressed indirectly: pending messages are processed first, then
                // Alt+Q is sent to whichever window has focus, so the press acts through the Alt+Q
                // mnemonic of the active form.
                Application.DoEvents();

                SendKeys.Send("%Q");
            }
        }

        /// <summary>
        /// Runs one paged query and rebinds the grid; when the query phase fails, the method
        /// returns before binding, so the grid keeps its previous data.
        /// </summary>
        public void ExecuteQuery()
        {
            Type gridType = this.Init.ListGrid.GetType();

            DataSet inDataSet = new DataSet();
            string currentPage =
                gridType.InvokeMember("CurrentPage", BindingFlags.GetProperty, null, this.Init.ListGrid, null).ToString();//[02]

            XmlDocument refXmlDoc = new XmlDocument();
            string newParentCondition;
            // A current page of 0 is sent as page 1, so the request never asks for page 0.
            currentPage = (currentPage == "0") ? "1" : currentPage;
            newParentCondition = _parentCondition != null ? _parentCondition : " 1=1 ";
            // Example request: ParentCondition " 1=1 ", PageSize 20, PageIndex 1, TemplateName
            // from sDataSourceLinkID and sWhereAs as inner XML. Values are inserted without
            // escaping, so a condition containing a double quote or & makes LoadXml throw before
            // the query runs.
            string inXML = string.Format("<Data ParentCondition=\"{0}\" PageSize=\"{1}\"  PageIndex=\"{2}\" TemplateName=\"{3}\" >{4}</Data>",
                newParentCondition, iPageSize, currentPage, sDataSourceLinkID, sWhereAs);

            refXmlDoc.LoadXml(inXML);

            string strReturnMessageText = "";

            try
            {
                SQLSource sqlSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                sqlSource.GetReferData(refXmlDoc.DocumentElement.OuterXml, inDataSet, out strReturnMessageText);

                #region 绑定(替换)自定义数据
                // Custom data, when present, replaces every table in the result.
                BindCustomData(inDataSet);
                #endregion

                #region 查看返回前再次获取订单,VouchID,解决带折扣参照时查看前拆单的问题.
                // Detail rows are fetched only when the toolbar has a control whose ToolTips value
                // is 查看.
                XmlNode viewNode = this.Init.dom.SelectSingleNode("Data/ToolBar/Control[./ToolTips[@Value='查看']]");                        
                if (viewNode != null)
                {
                    string viewVouchTempFile = string.Empty;
                    // The detail template name stays empty unless the template's path contains
                    // this list name, in which case V_InVouch is used.
                    if( this.Init.dom.BaseURI.Contains("列表_其他入库单列表_W") )
                    {
                        viewVouchTempFile = "V_InVouch";
                    }
                    string viewVouchIdList = string.Empty;
                    // Joins the primary key of each row as quoted values; sPrimaryKey must be a
                    // column of the first table, or the lookup throws into the catch below.
                    foreach (DataRow row in inDataSet.Tables[0].Rows)
                    {
                        if (string.IsNullOrEmpty(viewVouchIdList))
                        {
                            viewVouchIdList = "\'" + Tools.GetStringColumnValue(row[sPrimaryKey]) + "\'";
                         }
                        else
                        {
                            viewVouchIdList = viewVouchIdList + ",\'" + Tools.GetStringColumnValue(row[sPrimaryKey]) + "\'";
                        }
                    }
                    // 去掉前后可能出现的‘符号
                    viewVouchIdList = viewVouchIdList.TrimStart('\'');
                    viewVouchIdList = viewVouchIdList.TrimEnd('\'');
                    if (string.IsNullOrEmpty(viewVouchIdList))
                    {
                        viewVouchIdList = ApplicationConstraints.NullValueID;
                    }
                    DataSet viewDs = new DataSet();
                    sqlSource.GetOneVoucherData("<Root TemplateName='" + viewVouchTempFile + "' KeyValue=\"" + viewVouchIdList + "\"/>", viewDs, out strReturnMessageText);

                    // A message from the detail fetch is shown as a warning and the grid keeps its
                    // old data. Otherwise the table named by viewDs's DetailTableName property is
                    // added as a copy, because a DataTable held by one DataSet cannot be added to
                    // another.
                    if (strReturnMessageText != "")
                    {
                        RetailMessageBox.ShowWarning(strReturnMessageText);
                        return;
                    }
                    //将表的副本加入Dataset
                    inDataSet.Tables.Add(viewDs.Tables[viewDs.ExtendedProperties["DetailTableName"].ToString()].Copy());
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Any failure in the query phase, including a missing first table or key column,
                // ends here and leaves the grid bound to its previous data.
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0228 + ex.Message);
                strReturnMessageText = ex.Message;
                return;
            }

            //显示或去除选择框
            try
            {
                // The selection column is added to the data before binding, so the grid receives
                // it together with the rest of the columns.
                AddSelectableColumn(this.Init.ListGrid, inDataSet);
                gridType.InvokeMember("DataSource", BindingFlags.SetProperty, null, this.Init.ListGrid, new Object[] { inDataSet });
                gridType.InvokeMember("DataBind", BindingFlags.InvokeMethod, null, this.Init.ListGrid, null);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0229 + ex.Message);
            }
        }

        /// <summary>
        /// Takes a table placed in AppContext under CustomListData and removes it, so it replaces
        /// the query result for one query only; with no such table the result is left unchanged.
        /// </summary>
        private void BindCustomData(DataSet inDataSet)
        {
            DataTable dtCustomData = AppContext.GetData("CustomListData") as DataTable;
            if (dtCustomData == null) return;
            AppContext.RemoveData("CustomListData");
            inDataSet.Tables.Clear();
            inDataSet.Tables.Add(dtCustomData);
        }

        /// <summary>
        /// 编辑数据模板，通用动作-编辑
        /// </summary>
        /// <param name="strReceiptTemplateName">编辑XML文件名</param>
        /// <param name="strDataSourceLink">编辑数据库连接过程名</param>
        public void EditReceipt(string strReceiptTemplateName,string strDataSourceLink)
        {
            HandleEvent hEvent = new HandleEvent(this.Init);
            // EditVoucher gets false here and true in ShowReceipt; only editing reruns the query
            // afterwards so that changed rows show.
            hEvent.EditVoucher(strReceiptTemplateName, strDataSourceLink, false);
            RefreshWindow();
        }

        /// <summary>
        /// Opens the same voucher handling as EditReceipt with the flag set to true and leaves the
        /// list as it is.
        /// </summary>
        public void ShowReceipt(string strReceiptTemplateName, string strDataSourceLink)
        {
            HandleEvent hEvent = new HandleEvent(this.Init);
            hEvent.EditVoucher(strReceiptTemplateName, strDataSourceLink, true);
        }

        /// <summary>
        /// 删除数据模板，通用动作-删除
        /// </summary>
        /// <param name="strDeleteTemplateName">删除XML文件名</param>
        public void DeleteReceipt(string strDeleteTemplateName)
        {
            // The list is not re-queried after deletion here; RefreshWindow must be called to show
            // fresh rows.
            HandleEvent hEvent=new HandleEvent(this.Init);
            hEvent.DeleteVoucher(strDeleteTemplateName);
        }

        //查询窗体
        public void QueryReceipt()
        {
            frmQuery QueryFormInstance;

			// The first query dialog is created and initialised from Init; later calls show a
			// clone, so cancelling leaves the stored QueryForm untouched and only OK replaces it.
			if (QueryForm == null)
			{
				QueryFormInstance = new frmQuery();
				QueryFormInstance.Init(this.Init, this.Init.TemplateID);
			}
			else
			{
				QueryFormInstance = QueryForm.Clone();
			}
			if (DialogResult.OK == QueryFormInstance.ShowDialog(this))
			{
				this.QueryForm = QueryFormInstance;
			}
		}

		#region "刷新"
		/// <summary>
		/// 刷新窗体
		/// </summary>
		public void RefreshWindow()
		{
			// Refresh is a rerun of ExecuteQuery, using the grid's current page.
			ExecuteQuery();
		}
		#endregion

        private void frmList_Load(object sender, EventArgs e)
        {
            // Data loading runs before the init button is pressed, so a template can both show
            // initial rows and trigger its query button.
            if (_bListDataOnLoad)
            {
                ExecuteQuery();
            }
            ClickInitButton();
        }

        

        #region 对查询框的存取
        bool _bShowCheckBox;
        public bool ShowCheckBox 
        {
            get {return _bShowCheckBox; }
            set { _bShowCheckBox = value; }
        }
        private void AddSelectableColumn(System.Windows.Forms.Control grid, DataSet inDataSet)
        {
            // Does nothing unless ShowCheckBox is set; the grid argument is only checked for null.
            if (!_bShowCheckBox)
            {
                return;
            }

            if (grid == null || inDataSet == null)
            {
                return;
            }

            // The bool column defaults to false so every fetched row starts unselected; if the
            // result already has a column with that name, Add throws DuplicateNameException, which
            // ExecuteQuery reports as a binding error.
            if (inDataSet.Tables.Count > 0)
            {
                // 在DataTable中添加选择列
                DataColumn newColumn = new DataColumn(ApplicationConstraints.SelectColumnName, typeof(bool));
                newColumn.Caption = _SelectionColumnTitle;
                newColumn.DefaultValue = false;
                inDataSet.Tables[0].Columns.Add(newColumn);
            }
        }

        private void SetShowCheckBox(string sShowCheckBox)
        {
            // Null yields false through Convert.ToBoolean; empty text or anything other than
            // True/False throws FormatException and the catch sets false, so this method does not
            // throw.
            if(sShowCheckBox == null || sShowCheckBox.Length <= 0)
            {
                ShowCheckBox = false;
            }
            try
            {
                ShowCheckBox = Convert.ToBoolean(sShowCheckBox);
            }
            catch
            {
                ShowCheckBox = false;
            }
        }
		#endregion

        /// <summary>
        /// Caption given to the added selection column.
        /// </summary>
        private string _SelectionColumnTitle = "选择";

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Text = "FrmList";
        }
        #endregion

        private void CustomApplyUIText()
        {

        }

        private void ApplyUIText()
        {
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLister_Text;
        }
    }
}
