/*
 * Shows a configurable list window whose layout, data source, paging and print settings come from
 * an XML template file named by the list ID. The constructor and InitForm load that template,
 * build the controls through Init, and keep the list grid, which is reached only by reflection. On
 * Load, ExecuteQuery optionally fills the grid from an external method, a stored procedure or the
 * generic refer-data source, and then the init button is triggered. For print, preview and page
 * setup, GetPrintStyle and TransformPrintData build XML from the grid's visible columns and rows
 * and pass it to the parent container.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Xml;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Common;
using AppContext = UFIDA.Retail.Common.AppContext;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Shared;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;
using System.IO;


namespace UFIDA.Retail.Components
{
	/// <summary>
	/// frmList 的摘要说明。
	/// </summary>
	public class frmList : System.Windows.Forms.Form, UFIDA.Retail.Interfaces.IDataWindow, IEditForm
	{
		#region--Members--
        /// <summary>
        /// Only read and written through the TemplateID property; InitForm identifies the template
        /// through sListMainID instead.
        /// </summary>
        private string sTemplateID="";
        /// <summary>
        /// List template ID from the constructor. It names the template file, keys the saved page
        /// size and is stamped onto the config root as TemplateID.
        /// </summary>
        private string sListMainID="";
        /// <summary>
        /// Set to "1" in InitForm and written onto the config root as the AddOrLookup attribute
        /// before Init receives the document.
        /// </summary>
        private string sStatusID="";
		/// <summary>
		/// Taken from the template's DataSourceLink attribute. It is sent as TemplateName in query
		/// and column-width requests, and the value "BusinessBalance" selects the stored-procedure
		/// path in ExecuteQuery.
		/// </summary>
		private string sDataSourceLinkID="";		// 报表模板库表头ID
        private string sMainID = "";
		private string sDataSourceLink=string.Empty;// 报表数据源
		private string sSql=string.Empty;			// 报表数据源SQL语句
		private string sWhereAs=string.Empty;		// 报表查询条件
		private string sDefaultWhere=string.Empty;	// 默认条件
		private string sOrderBy=string.Empty;       // 排序
		private string sPrimaryKey=string.Empty;	// 主键
		private string sMainTableName=string.Empty;  // 单据头表
		private string sMainPrimaryKey=string.Empty; // 单据头表主键
		/// <summary>
		/// The default of 20 holds only until InitForm replaces it with the saved or configured
		/// page size.
		/// </summary>
		private int iPageSize=20;					// 单页显示行数
		private bool bHasChanged = false;

		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Form mainForm;
        public Init init;
        private ValueControls valueControls = new ValueControls();
        private string m_sReturnIDs = "";
		private frmQuery queryForm;
		private System.Xml.XmlDocument configDocument;
		private string _parentCondition;			// 父窗体的过滤条件
        private string _xslfile;
        private string _templatefile;
        private string _printtype;
        /// <summary>
        /// The list grid built by Init. Its DataSource and Grid properties are read by reflection,
        /// so any grid type that exposes those members by name will work.
        /// </summary>
        private System.Windows.Forms.Control _datagrid;
        /// <summary>
        /// Caption given to the boolean selection column that AddSelectableColumn adds.
        /// </summary>
        private string _SelectionColumnTitle = "选择";
		#endregion

		#region--constructors--
		/// <summary>
        /// 创建对象
		/// </summary>
        /// <param name="mainForm">主窗体</param>
		/// <param name="sListMainID">模板主键</param>
        public frmList(System.Windows.Forms.Form MainForm, string ListMainID)
        {
            // ApplyUIText sets a default caption here, and InitForm later replaces it with the
            // template's Caption attribute.
            InitializeComponent();
            ApplyUIText();
            this.BackColor = Style.Instance.MainFormColor;
            // Must run before the PageSize call below, because InitForm creates init and reads the
            // page size that is pushed to the grid.
            InitForm(MainForm, ListMainID);
            try
            {
                // A main form that does not implement IDataWindowContainer2 makes the cast throw,
                // so _parent stays null and the status and print members below do nothing.
                _parent = (IDataWindowContainer2)MainForm;
            }
            catch
            {
                _parent = null;
            }
            // Pushes the page size read from settings or the template into the grid by reflection,
            // so the grid class only needs a writable PageSize property.
            this.Init.ListGrid.GetType().InvokeMember("PageSize", BindingFlags.SetProperty, null, this.Init.ListGrid, new object[] { PageSize });

        }

		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed components are released only on an explicit Dispose, not when the finalizer
			// runs.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#endregion


		#region--properties--

		public System.Windows.Forms.Form MainForm				
		{
			get{return mainForm;}
			set{mainForm = value;}
		}

        /// <summary>
        /// The same object as the public init field and FormEngine; InitForm creates it.
        /// </summary>
        public Init Init
        {
            get { return init; }
            set { init = value; }
        }
		public frmQuery QueryForm
		{
			get{return queryForm;}
			set{queryForm = value;}
		}
		public string ParentCondition
		{
			get{return _parentCondition;}
			set{_parentCondition = value;}
		}

        /// <summary>
        /// Result of the last ExecuteQuery. It is replaced by a new DataSet on every call.
        /// </summary>
        private DataSet dsDataSource;
        public DataSet DataSource
        {
            get { return dsDataSource; }
            set { dsDataSource = value; }
        }
		#endregion

		#region Window 设计器生成的代码


		private void InitializeComponent()
		{
			// 
			// Form1
			// 
			this.SuspendLayout();
            this.AutoScaleMode = AutoScaleMode.None;
			this.ClientSize = new System.Drawing.Size(656, 421);
			this.Name = "frmList";
            this.Padding = new System.Windows.Forms.Padding(4);
			this.ShowInTaskbar = false;
			this.Text = "frmList";
			this.Load += new System.EventHandler(this.frmList_Load);
			this.Closed += new System.EventHandler(this.frmList_Closed);
			this.ResumeLayout(false);
		}

		#endregion

        public IDataWindowContainer2 ContainerWindow
        {
            get
            {
                return _parent;
            }
        }

        #region DataWin 接口实现

        /// <summary>
        /// Container that receives status text and print requests. It is null when the main form is
        /// not a container.
        /// </summary>
        IDataWindowContainer2 _parent;



        //status op
        public void SetStatusText(string Text, StatusMessageType sType)
        {
            // Status messages are silently dropped when there is no container.
            if (_parent == null)
            {
                return;
            }
            _parent.SetStatusText(Text, sType);
        }

        /// <summary>
        /// 数据转换
        /// </summary>
        /// <param name="Data"></param>
        /// <returns></returns>
        private bool TransformPrintData(out string  Data)
        {
            // Returns false, with Data null, when there is no grid or no detail rows to print.
            bool bRet = false;
            Data = null;
            if (_datagrid == null)
            {
                return bRet;
            }

            Type grdType = _datagrid.GetType();
            // Reads the grid's bound DataSet by reflection. The detail table named by
            // ApplicationConstraints.DetailTableName is the only table that is printed.
            DataSet ds = (DataSet)grdType.InvokeMember("DataSource",System.Reflection.BindingFlags.GetProperty,null,_datagrid,null);
            if (ds == null || ds.Tables.Count <= 0|| ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count<=0)
            {
                return bRet;
            }

            XmlDocument xnDoc = new XmlDocument();
            // Skeleton print document: page header, title, empty table head and foot, and a footer
            // holding a resource text. The later steps fill it by XPath.
            string strDoc = string.Format(
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><数据 xmlns:msxsl=\"urn:schemas-microsoft-com:xslt\" xmlns:selsaro=\"urn:selsaro-retail-scripts\"><任务>"
                + "<页眉></页眉><标题>班次档案</标题><表头 /><表体><表体头></表体头><表体尾></表体尾></表体><页脚> {0}</页脚></任务></数据>",
                UFIDA_Retail_Components.RES_STR_INFO_0359);
            xnDoc.LoadXml(strDoc);

            // Makes sure the page-header node exists before the print timestamp is written into
            // it.
            XmlNode xn = xnDoc.DocumentElement.SelectSingleNode("/数据/任务/页眉");
            if (xn == null)
            {
                XmlElement ele = xnDoc.CreateElement("页眉");
                xnDoc.DocumentElement.SelectSingleNode("/数据/任务").AppendChild(ele);
                xn = xnDoc.DocumentElement.SelectSingleNode("/数据/任务/页眉");
            }
            // Example: 5 March 2024 14:07 becomes 2024年03月05日 14时07分.
            xn.InnerXml = System.DateTime.Now.ToString("yyyy年MM月dd日 HH时mm分");

            xn = xnDoc.DocumentElement.SelectSingleNode("/数据/任务/标题");
            // The window caption becomes the printed title.
            xn.InnerXml = this.Text;

            xn = xnDoc.DocumentElement.SelectSingleNode("/数据/任务/表体/表体头");
            // Reads the grid's Grid property and casts it to ExUltraGrid. The walk below then
            // follows columns in on-screen order, starting from the first visible column of band
            // 0.
            ExUltraGrid grid = (ExUltraGrid)grdType.InvokeMember("Grid",System.Reflection.BindingFlags.GetProperty,null,_datagrid,null);
            Infragistics.Win.UltraWinGrid.UltraGridColumn col = grid.DisplayLayout.Bands[0].GetFirstVisibleCol(grid.ActiveColScrollRegion, false);
            while(col!=null)
            {
                long width = col.Width;
                // A header cell is written only for a column that is wider than zero and also
                // exists in the detail table. The row loop below uses the same filter so header
                // and body cells line up.
                if(width>0 && ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(col.Key)!=-1)
                {
                    XmlElement ele = xnDoc.CreateElement("单元");
                    ele.InnerText = col.Header.Caption;
                    xn.AppendChild(ele);
                }
                col = col.GetRelatedVisibleColumn(VisibleRelation.Next);
            }
            // Only windows whose caption is one of the two texts checked next get a table foot
            // with shift name, handover and takeover cells.
            XmlElement eleCol;
            // special code for class "店存统计","收款统计"
            if (this.Text == "店存统计" || this.Text == "收款统计")
            {
                xn = xnDoc.DocumentElement.SelectSingleNode("/数据/任务/表体/表体尾");
                eleCol = xnDoc.CreateElement("单元");
                eleCol.InnerText = "班次：" + Tools.GetStringSysPara("班次名称");
                xn.AppendChild(eleCol);

                eleCol = xnDoc.CreateElement("单元");
                eleCol.InnerText = "交班人：";
                xn.AppendChild(eleCol);

                eleCol = xnDoc.CreateElement("单元");
                eleCol.InnerText = "接班人：";
                xn.AppendChild(eleCol);
            }

            
            string sValue="";

            xn = xnDoc.DocumentElement.SelectSingleNode("/数据/任务/表体");
            // One 表体行 per detail row. Each row repeats the visible-column walk so cell order
            // matches the header.
            for (int i = 0; i < ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count; i++)
            {
                XmlElement eleRow = xnDoc.CreateElement("表体行");

                col = grid.DisplayLayout.Bands[0].GetFirstVisibleCol(grid.ActiveColScrollRegion, false);
                while (col != null)
                {
                    if (col.Width > 0)
                    {
                        XmlElement ele = xnDoc.CreateElement("单元");
                        // The cell element is created for every column wider than zero, but it is
                        // appended only when the column exists in the detail table, matching the
                        // header filter.
                        if (ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(col.Key) != -1)
                        {
                            // Boolean source columns print as 是 or 否, and DBNull prints as an
                            // empty cell.
                            if (ds.Tables[ApplicationConstraints.DetailTableName].Columns[col.Key].DataType == Type.GetType("System.Boolean"))
                            {
                                if (ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key] != DBNull.Value)
                                {
                                    sValue = Convert.ToBoolean(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]) ? "是" : "否";
                                }
                                else
                                {
                                    sValue = "";
                                }

                            }
                            else if (col.DataType == Type.GetType("System.String"))
                            {
                                // A grid column typed as string without a Format prints the raw
                                // value. With a Format, DateTime data is formatted as a date, and
                                // any other data is tried as a decimal.
                                string sFormat = col.Format;
                                if (sFormat == "")
                                {
                                    sValue = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                                }
                                else if (ds.Tables[ApplicationConstraints.DetailTableName].Columns[col.Key].DataType == Type.GetType("System.DateTime"))
                                {
                                    if (ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key] == DBNull.Value)
                                    {
                                        sValue = "";
                                    }
                                    else
                                    {
                                        sValue = Convert.ToDateTime(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]).ToString(sFormat);
                                    }
                                }
                                else
                                {
                                    // Example: Format "0.00" on the value 3.5 gives "3.50". A
                                    // value that cannot convert to decimal falls back to its plain
                                    // ToString text.
                                    try
                                    {
                                        sValue = Convert.ToDecimal(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key]).ToString(sFormat);
                                    }
                                    catch
                                    {
                                        sValue = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                                    }
                                }

                            }
                            else
                            {
                                sValue = ds.Tables[ApplicationConstraints.DetailTableName].Rows[i][col.Key].ToString();
                            }
                            // A sValue left over from a previous cell is never reused, because
                            // every branch above assigns it.
                            ele.InnerText = sValue;									

                            eleRow.AppendChild(ele);
                        }
                        
                    }
                    col = col.GetRelatedVisibleColumn(VisibleRelation.Next);
                }

                xn.AppendChild(eleRow);
            }
            // The finished XML is returned as text. GetPrintData sets IsFile false so the
            // container treats it as content, not a path.
            Data = xnDoc.InnerXml.ToString();
            bRet = true;
       
            return bRet;
        }

        /// <summary>
        /// 获取列宽
        /// </summary>
        /// <param name="strError"></param>
        /// <returns></returns>
        private string GetPrintColumnWidth(string strError)
        {
            // Asks the data layer for stored print column widths of this template, keyed by
            // sDataSourceLinkID as TemplateName.
            XmlDocument xmlDoc = new XmlDocument();
            string sTemplate = "<Data TemplateName='" + sDataSourceLinkID + "'></Data>";
            xmlDoc.LoadXml(sTemplate);

            string sColumnWidth = "";
            strError = "";

            // Any exception leaves the result empty, so callers must treat "" as "no stored
            // widths".
            try
            {
                SQLSource dbSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                dbSource.GetPrintColumnWidth(xmlDoc.DocumentElement.OuterXml, ref sColumnWidth, ref strError);
            }
            catch
            {
                strError = UFIDA_Retail_Components.RES_STR_INFO_0223;
            }
            return sColumnWidth;
        }

        /// <summary>
        /// 获取打印格式（打印格式,是不是模板,模板文件路径）
        /// </summary>
        /// <param name="Style"></param>
        /// <param name="IsFile"></param>
        /// <returns></returns>
        public bool GetPrintStyle(out string Style, ref bool IsFile, out string StylePath)
        {
            // Loads the template print-format file, updates its alignment and column-width
            // attributes to match the grid, and returns the modified XML as text.
            XmlDocument xmlDocxsl = new XmlDocument();
            XmlDocument xmlDoc = new XmlDocument();
            string style = "";
            string align = "";
            int width = 150;
            // Path pattern: DataPath\xml\PrintXsl\<PrintTemplate attribute>.xml. A missing file
            // makes the method return false, and every print action then reports an error.
            string xslFilePath = SysPara.GetSysPara("DataPath") + "\\xml\\PrintXsl\\" + _templatefile + ".xml";
            StylePath = xslFilePath;
            string strError = "";

            if (File.Exists(xslFilePath))
            {
                xmlDocxsl.Load(xslFilePath);

                // 表头居中
                XmlNode nd = xmlDocxsl.DocumentElement.SelectSingleNode("/格式/表体/表体头");
                XmlAttribute atr;
                // The table head is always centred: the attribute is added when missing and
                // overwritten when present.
                if (nd.Attributes.GetNamedItem("对齐方式") == null)
                {
                    atr = xmlDocxsl.CreateAttribute("对齐方式");
                    atr.InnerXml = "中";
                    nd.Attributes.Append(atr);
                }
                else
                {
                    nd.Attributes.GetNamedItem("对齐方式").Value = "中";
                }

                XmlNode ndBody = xmlDocxsl.DocumentElement.SelectSingleNode("/格式/表体");
                XmlNode ndRow = xmlDocxsl.DocumentElement.SelectSingleNode("/格式/表体/表体行");
                XmlAttribute oex;
                // Ensures the body row has an alignment attribute; its value is filled in only
                // when stored widths are found.
                if (ndRow.Attributes.GetNamedItem("对齐方式") == null)
                {
                    oex = xmlDocxsl.CreateAttribute("对齐方式");
                    ndRow.Attributes.Append(oex);
                }

                // 获取宽度数据
                string retstr = GetPrintColumnWidth(strError);

                // When no widths come back, the file is returned with only the alignment changes
                // and no 列宽 list.
                if (retstr != "" && retstr != null)
                {
                    // The whole width XML is lowercased so that the lowercased grid MappingName
                    // below matches fchrdescription regardless of case.
                    xmlDoc.LoadXml(retstr.ToLower());

                    // Here the grid's Grid property is cast to a WinForms DataGrid, and its first
                    // table style supplies the column order and widths.
                    Type grdType = _datagrid.GetType();
                    DataGrid grid = (DataGrid)grdType.InvokeMember("Grid", System.Reflection.BindingFlags.GetProperty, null, _datagrid, null);
                    DataSet ds = (DataSet)grdType.InvokeMember("DataSource", System.Reflection.BindingFlags.GetProperty, null, _datagrid, null);

                    // Only columns wider than zero that exist in the detail table add an entry, so
                    // both lists have one value per printed column.
                    for (int i = 0; i < grid.TableStyles[0].GridColumnStyles.Count; i++)
                    {
                        if (grid.TableStyles[0].GridColumnStyles[i].Width > 0 && ds.Tables[ApplicationConstraints.DetailTableName].Columns.IndexOf(grid.TableStyles[0].GridColumnStyles[i].MappingName) != -1)
                        {
                            // 转换为小写，打印宽度才能取出来
                            string stremp = grid.TableStyles[0].GridColumnStyles[i].MappingName.ToLower();
                            // Looks up the stored width row whose fchrdescription equals the
                            // column name. A column with no stored row or no width element gets
                            // 200.
                            XmlNode xnRow = xmlDoc.DocumentElement.SelectSingleNode("//referset[fchrdescription='" + stremp + "']");
                            if (xnRow != null)
                            {
                                XmlNode xnRowfintpw = xnRow.SelectSingleNode("fintprintcolumnwidth");
                                if (xnRowfintpw != null)
                                {
                                    width = Convert.ToInt32(xnRowfintpw.InnerXml);
                                }
                                else
                                {
                                    width = 200;
                                }

                            }
                            else
                            {
                                width = 200;
                            }
                            // 对不同的数据类型做相应的对齐规定
                            switch (ds.Tables[ApplicationConstraints.DetailTableName].Columns[grid.TableStyles[0].GridColumnStyles[i].MappingName].DataType.ToString())
                            {
                                // Booleans are centred, integer and decimal types are
                                // right-aligned, and all other types are left-aligned.
                                case "System.Boolean":
                                    align = align + (align == "" ? "" : ",") + "中";
                                    break;
                                case "System.Int16":
                                case "System.Int32":
                                case "System.Int64":
                                case "System.Decimal":
                                    align = align + (align == "" ? "" : ",") + "右";
                                    break;
                                default:
                                    align = align + (align == "" ? "" : ",") + "左";
                                    break;
                            }
                            // Builds comma lists. Example: a string column with a stored width of
                            // 120 and a decimal column without one give 列宽 "120,200" and 对齐方式
                            // "左,右".
                            style = style + (style == "" ? "" : ",") + width.ToString();
                            
                        }
                    }
                    
                    // 列宽
                    if (ndBody.Attributes.GetNamedItem("列宽") == null)
                    {
                        // The width list goes on the 表体 node and the alignment list on 表体行, each
                        // created when missing and overwritten otherwise.
                        XmlAttribute boo = xmlDocxsl.CreateAttribute("列宽");
                        boo.InnerXml = style;
                        ndBody.Attributes.Append(boo);
                    }
                    else
                    {
                        ndBody.Attributes.GetNamedItem("列宽").Value = style;
                    }
                    // 对齐方式
                    if (ndRow.Attributes.GetNamedItem("对齐方式") == null)
                    {
                        XmlAttribute adp = xmlDocxsl.CreateAttribute("对齐方式");
                        adp.InnerXml = align;
                        ndRow.Attributes.Append(adp);
                    }
                    else
                    {
                        ndRow.Attributes.GetNamedItem("对齐方式").Value = align;
                    }
                }
                // Style becomes the edited XML text and IsFile turns false, while StylePath still
                // names the source file.
                Style = xmlDocxsl.InnerXml;		// Style 现在变成 XML
                IsFile = false;					// 改成非文件路径
                return true;
            }
            else
            {
                // Style is null on failure and IsFile is left unchanged.
                Style = null;
                return false;
            }
        }

		/// <summary>
		/// 表头名称
		/// </summary>
        public string Title
        {
            get
            {
                return this.Text;
            }
        }

        /// <summary>
        /// 获取打印数据
        /// </summary>
        /// <param name="Data"></param>
        /// <returns></returns>
        public bool GetPrintData(out string Data, ref bool IsFile)
        {
            // Print data is always returned as inline XML, never as a file path.
            IsFile = false;
            return TransformPrintData(out Data);
        }

        /// <summary>
        /// 可否退出
        /// </summary>
        /// <returns></returns>
        public bool CanClose()
        {
            // Closing is never blocked.
            return true;
        }

        /// <summary>
        /// 描述
        /// </summary>
        public string Description
        {
            get
            {
                return null;
            }
        }


        public bool GetPOSPrintData(out string Data)
        {
            Data = null;
            // This window offers no POS receipt data.
            return false;
        }

        /// <summary>
        /// 窗体主图标
        /// </summary>
        public System.Drawing.Icon WindowIcon
        {
            get
            {
                return this.Icon;
            }
        }

        /// <summary>
        /// 是否已修改
        /// </summary>
        public bool HasChanged
        {
            get
            {
                // Only stored here. Nothing in this class sets it to true.
                return bHasChanged;
            }
            set
            {
                bHasChanged = value;
            }
        }
        #endregion
		#region--IReferForm Members--
		private string _primarycontrolname="";
		// Focus的控件名称
        public string PrimaryControlName			
		{
			get{return _primarycontrolname;}
			set{_primarycontrolname=value;}
		}


		/// <summary>
		/// Read from the template's ListDataOnLoad attribute. When true, frmList_Load runs the
		/// query as soon as the window opens.
		/// </summary>
		private bool _bListDataOnLoad;
		public bool ListDataOnLoad					// Query完毕之后显示即有数据
		{
			get{return _bListDataOnLoad;}
			set{_bListDataOnLoad=value;}
		}
		public string DefaultWhere					// 默认条件
		{
			get{return this.sDefaultWhere;}
			set{this.sDefaultWhere=value;}
		}
		public string Sql							// 数据源SQL语句
		{
			get{return this.sSql;}
			set{this.sSql = value;}
		}
		/// <summary>
		/// XML added as the inner content of the query request in ExecuteQuery, so it has to be
		/// well-formed XML.
		/// </summary>
		public string WhereAs						// 参照查询条件的子句
		{
			get{return this.sWhereAs;}
			set{this.sWhereAs = value;}
		}
		public string OrderBy						// 排序字段
		{
			get{return this.sOrderBy;}
			set{this.sOrderBy = value;}
		}

        /// <summary>
        /// Held for callers; this class itself never reads it.
        /// </summary>
        private XmlElement m_elListRefInitXML;
        /// <summary>
        /// 参照传递过来为参照控件初始化的参数
        /// </summary>
        public XmlElement ListRefInitXML
        {
            get { return m_elListRefInitXML; }
            set { m_elListRefInitXML = value; }
        }

		public string FormMainID
		{
			get{return this.sMainID;}
			set{this.sMainID = value;}
		}
		public string PrimaryKey					// 主键
		{
			get{return this.sPrimaryKey;}
			set{this.sPrimaryKey = value;}
		}
		public string MainTableName					// 单据头表
		{
			get{return this.sMainTableName;}
			set{this.sMainTableName = value;}
		}
		public string MainPrimaryKey				// 单据头表主键
		{
			get{return this.sMainPrimaryKey;}
			set{this.sMainPrimaryKey = value;}
		}
		public string TemplateID
		{
			get{return this.sTemplateID;}
			set{this.sTemplateID = value;}
		}
		/// <summary>
		/// Read-only access to the ValueControls created with the form.
		/// </summary>
		public ValueControls OwnValueControls
		{
			get{return this.valueControls;}
		}
		public string ReturnIDs
		{
			get{return this.m_sReturnIDs;}
			set{this.m_sReturnIDs = value;}
		}
		/// <summary>
		/// Changing this after construction does not resize the grid; the grid receives the value
		/// only in the constructor.
		/// </summary>
		public int PageSize							// 单页显示行数
		{
			get{return this.iPageSize;}
			set{this.iPageSize = value;}
		}

		#endregion

		#region --Private Functions

		/// <summary>
		/// 初始化表单
		/// </summary>
		private void InitForm(System.Windows.Forms.Form MainForm, string ListMainID)
		{
			// Reads the template file, applies its settings to the fields, builds the controls
			// through Init and connects grid events.
			sStatusID="1";	// 列示状态
			mainForm = MainForm;

			#region 导入模板的单据头信息

            sListMainID = ListMainID;
            sTemplateID = TemplateID;
			configDocument = new XmlDocument();
			string configDocPath;
            XmlNode xnClassName;
            XmlDocument xmlClassDoc;
            try
            {
                // Template path pattern: DataPath\xml\Receipt\<ListMainID>.xml.
                configDocPath = SysPara.GetSysPara("DataPath") + "\\xml\\Receipt\\" + sListMainID + ".xml";
                // 加载自定义类
                configDocument = UFIDA.Retail.Common.Tools.LoadXml(configDocPath,true);
                // A ConfigDocument node names an external method that returns a replacement
                // XmlDocument. A null return shows an error and stops initialisation.
                xnClassName = configDocument.DocumentElement.SelectSingleNode("ConfigDocument");
                if (xnClassName != null)
                {
                    xmlClassDoc = HandleEventHelper.CallMethod(xnClassName, new object[] { configDocument }) as XmlDocument;
                    if (xmlClassDoc == null)
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        return;
                    }
                    configDocument = xmlClassDoc;
                }
            }
            catch (XmlException xmlEx)
            {
                // Only XML parse errors are caught here; other exceptions from loading propagate
                // to the constructor.
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0237,sListMainID, xmlEx.Message));
                return;
            }
			// These attributes are stamped on before Init is built, so the engine sees the
			// template ID and list status.
			configDocument.DocumentElement.SetAttribute("TemplateID", sListMainID);
			configDocument.DocumentElement.SetAttribute("AddOrLookup", sStatusID);
            // Replaces the caption set by ApplyUIText with the template's Caption attribute.
            this.Text = configDocument.DocumentElement.GetAttribute("Caption");
            sDataSourceLinkID = configDocument.DocumentElement.GetAttribute("DataSourceLink");

            // The template's PageSize attribute is passed as the second argument to the integer
            // setting keyed by the list ID; Grid_PageSizeChanged writes under the same key.
            iPageSize = UFIDA.Retail.Common.SysPara.GetInteger(sListMainID, Tools.GetIntAttribute(configDocument.DocumentElement, "PageSize"));

            sPrimaryKey = Tools.GetStringAttribute(configDocument.DocumentElement, "PrimaryKey");
            sMainTableName = Tools.GetStringAttribute(configDocument.DocumentElement, "MainTableName");
            sMainPrimaryKey = Tools.GetStringAttribute(configDocument.DocumentElement, "MainPrimaryKey");
            // An empty or missing value means false. Any text other than true or false,
            // case-insensitive, makes Convert.ToBoolean throw here, outside the try.
            string sValue = Tools.GetStringAttribute(configDocument.DocumentElement, "ListDataOnLoad");
            if (sValue == null || sValue.Length <= 0)
            {
                _bListDataOnLoad = false;
            }
            else
            {
                _bListDataOnLoad = Convert.ToBoolean(sValue);
            }

            // Print settings from the template. Of these, GetPrintStyle uses only PrintTemplate.
            _xslfile = Tools.GetStringAttribute(configDocument.DocumentElement, "PrintXsl");
            _templatefile = Tools.GetStringAttribute(configDocument.DocumentElement, "PrintTemplate");
            _printtype = Tools.GetStringAttribute(configDocument.DocumentElement, "PrintType");
            // These setters must run before any query, because AddSelectableColumn reads both
            // flags.
            SetShowCheckBox(Tools.GetStringAttribute(configDocument.DocumentElement, "ShowCheckBox"));
            SetCheckBoxValue(Tools.GetStringAttribute(configDocument.DocumentElement, "CheckBoxDefValue"));

			#endregion

			// 创建Init对象
			init = new Init(mainForm, this, configDocument);
			// Init is given the main form at construction but then has its MainForm set to this
			// window, and the controls are built from the "Main" section.
			init.LineHeight = 10;
			init.MainForm = this;
			init.BuildForm("Main");
			//添加所有事件,非doevent,具有唯一性
			_datagrid = init.ListGrid;
			
			// Hooks the form-level events declared in the template.
			HandleEventHelper.InitFormEvents(this, configDocument.DocumentElement);
			
            Type grdType = _datagrid.GetType();


            
            // The handler is attached by reflection only if the grid type declares
            // PageSizeChanged. It is bound to a private method by name, so renaming
            // Grid_PageSizeChanged breaks it at run time.
            EventInfo info = grdType.GetEvent("PageSizeChanged");
            if (info != null)
            {
                Type type = info.EventHandlerType;
                info.AddEventHandler(_datagrid, Delegate.CreateDelegate(type, this, "Grid_PageSizeChanged"));
            }


		}

		/// <summary>
		/// 执行查询
		/// </summary>
		public void ExecuteQuery()
		{
            // Fills dsDataSource along one of three paths (external method, business-balance
            // procedure or generic source), then adds the selection column and binds the grid.
            Type grdType = init.ListGrid.GetType();

            // 添加扩展事件
            string fullPath = string.Format("/Data/Events/{0}/{1}", this.GetType().Name, "ExecuteQuery");
            // Example path: /Data/Events/frmList/ExecuteQuery. It uses the runtime type name, so a
            // derived form looks under its own name.
            XmlNode xnComm = configDocument.SelectSingleNode(fullPath);
            dsDataSource = new DataSet();
            if (xnComm != null)
            {
                ExternalMethodCallArgs extMethodCallArgs = new ExternalMethodCallArgs();
                extMethodCallArgs.ConfigNode = configDocument;

                // The external method receives this form and the config document. A result that is
                // not a DataSet leaves dsDataSource null, and null is then bound to the grid.
                object ds = HandleEventHelper.CallMethod(xnComm, new object[] { this,extMethodCallArgs});
                dsDataSource = ds as DataSet;
                
                if (dsDataSource != null && dsDataSource.Tables.Count > 0)
                {
                    // Paging metadata is added only when the external result lacks it, giving one
                    // page that holds every row of the first table.
                    if (!dsDataSource.ExtendedProperties.Contains("TotalPage")) dsDataSource.ExtendedProperties.Add("TotalPage", 1);
                    if (!dsDataSource.ExtendedProperties.Contains("TotalRecord")) dsDataSource.ExtendedProperties.Add("TotalRecord", dsDataSource.Tables[0].Rows.Count);
                }
            }
            else
            {
                string iPageIndex = grdType.InvokeMember("CurrentPage", BindingFlags.GetProperty, null, init.ListGrid, null).ToString();
                XmlDocument xmldoc = new XmlDocument();
                string para = ParentCondition != null ? ParentCondition : " 1=1 ";
                // The grid reports page "0" before any paging, which is sent as page 1.
                string curPage = iPageIndex == "0" || iPageIndex == "0" ? "1" : iPageIndex;
                // Example: ParentCondition null, page 0, size 20, link X and WhereAs "<Where/>"
                // give <Data ParentCondition=" 1=1 " PageSize="20" PageIndex="1"
                // TemplateName="X"><Where/></Data>.
                string sParameters = string.Format("<Data ParentCondition=\"{0}\" PageSize=\"{1}\"  PageIndex=\"{2}\" TemplateName=\"{3}\" >{4}</Data>", para, iPageSize, curPage, sDataSourceLinkID, sWhereAs); //添加双引号, 否则为空时出错

                // Parsing happens outside the try below, so malformed WhereAs XML throws to the
                // caller instead of showing the query error.
                xmldoc.LoadXml(sParameters);
                string strError = "";
                try
                {
                    if (sDataSourceLinkID == "BusinessBalance")
                    {
                        string sql = string.Empty;
                        SqlParameter[] parameters;
                        string dtmStartDate, dtmEndDate;
                        XmlNode xn;
                        string squadID = Tools.GetStringSysPara("班次ID");
                        // The procedure call has three shapes: operator only when no squad-date
                        // node exists; operator, shift ID and dates when a shift ID is set; and
                        // null for the shift when it is empty.
                        xn = xmldoc.SelectSingleNode("//Where/Node[@Name='fdtmSquadDate']");
                        if (xn != null)
                        {
                            dtmStartDate = Tools.GetStringAttribute((XmlElement)xn, "Value");
                            xn = xmldoc.SelectSingleNode("//Where/Node[@Name='fdtmEndDate']");
                            dtmEndDate = Tools.GetStringAttribute((XmlElement)xn, "Value");
                            if (squadID != string.Empty)
                            {
                                sql = "Exec dbo.sp_GetBusinessBalance @OperatorName,@SquadID,@StartDate,@EndDate";
                                parameters = new SqlParameter[] {
                                    new SqlParameter("@OperatorName", (object)Tools.GetStringSysPara("操作员名称") ?? string.Empty),
                                    new SqlParameter("@SquadID", (object)squadID ?? string.Empty),
                                    new SqlParameter("@StartDate", (object)dtmStartDate ?? string.Empty),
                                    new SqlParameter("@EndDate", (object)dtmEndDate ?? string.Empty) };
                            }
                            else
                            {
                                sql = "Exec dbo.sp_GetBusinessBalance @OperatorName,null,@StartDate,@EndDate";
                                parameters = new SqlParameter[] {
                                    new SqlParameter("@OperatorName", (object)Tools.GetStringSysPara("操作员名称") ?? string.Empty),
                                    new SqlParameter("@StartDate", (object)dtmStartDate ?? string.Empty),
                                    new SqlParameter("@EndDate", (object)dtmEndDate ?? string.Empty) };
                            }
                        }
                        else
                        {
                            sql = "Exec dbo.sp_GetBusinessBalance @OperatorName,null";
                            parameters = new SqlParameter[] {
                                new SqlParameter("@OperatorName", (object)Tools.GetStringSysPara("操作员名称") ?? string.Empty) };
                        }
                        dsDataSource = SqlAccess.ExecuteDataset(Tools.GetStringSysPara("SysConn"), CommandType.Text, sql, parameters);
                        // The first result table is renamed to the detail table name so the grid
                        // and printing find it.
                        dsDataSource.Tables[0].TableName = ApplicationConstraints.DetailTableName;
                        dsDataSource.ExtendedProperties["TotalPage"] = 1;
                        dsDataSource.ExtendedProperties["PageNum"] = 1;
                        // TotalRecord is set to the row count plus one; with 5 rows it is 6.
                        dsDataSource.ExtendedProperties["TotalRecord"] = dsDataSource.Tables[0].Rows.Count + 1;
                    }
                    else
                    {
                        SQLSource dbSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                        dbSource.GetReferData(xmldoc.DocumentElement.OuterXml, dsDataSource, out strError);
                        // May swap the freshly read tables for a cached custom table, so the key
                        // collection below reads whatever table is first afterwards.
                        BindCustomData(dsDataSource);
                        // 解决 60785 单据浏览界面，加载的数据与列表界面加载的数据发生冲突。
                        XmlNode xnBtnQtry = init.dom.SelectSingleNode("Data/ToolBar/Control[./ToolTips[@Value='查看']]");
                        // Finds the toolbar control whose tooltip is 查看 and the DataSourceLink of
                        // its click handler. When both exist, detail data for every listed key is
                        // loaded into the same DataSet.
                        if (xnBtnQtry != null)
                        {
                            XmlNode xnBtnQtryName = xnBtnQtry.SelectSingleNode("Name");
                            XmlNode xnBtnQtryDataSource = init.dom.SelectSingleNode(string.Format("Data/Events/MainControl/ControlName[@Value='{0}']/onClick/执行函数/DataSourceLink", xnBtnQtryName.Attributes["Value"].Value));
                            if (xnBtnQtryDataSource != null)
                            {
                                string sTemplateName = xnBtnQtryDataSource.Attributes["Value"].Value;
                                string id = string.Empty;
                                // Keys are quoted and comma-joined, and the outer quotes are then
                                // trimmed. Keys A, B and C become A','B','C, which the
                                // KeyValue="..." attribute below wraps.
                                foreach (DataRow dr in dsDataSource.Tables[0].Rows)
                                {
                                    if (string.IsNullOrEmpty(id))
                                    {
                                        id = "'" + Tools.GetStringColumnValue(dr[sPrimaryKey]) + "'";
                                    }
                                    else
                                    {
                                        id += ",'" + Tools.GetStringColumnValue(dr[sPrimaryKey]) + "'";
                                    }
                                }
                                id = id.TrimStart('\'');
                                id = id.TrimEnd('\'');
                                if (string.IsNullOrEmpty(id))
                                {
                                    // An empty list sends the NullValueID placeholder rather than
                                    // an empty key.
                                    id = ApplicationConstraints.NullValueID;
                                }
                                DataSet ds = new DataSet();
                                dbSource.GetOneVoucherData("<Root TemplateName='" + sTemplateName + "' KeyValue=\"" + id + "\"/>", ds, out strError);
                                // A reported error shows a warning and returns before binding, so
                                // the grid keeps its previous data.
                                if (strError != "")
                                {
                                    RetailMessageBox.ShowWarning(strError);
                                    return;
                                }
                                //把现存的数据表格名赋值给最新的数据集
                                dsDataSource.Tables.Add(ds.Tables[ds.ExtendedProperties["DetailTableName"].ToString()].Copy());
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure on these paths, including a duplicate table name on the Add
                    // above, reports the error and leaves the grid unbound.
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0228 + ex.Message);
                    strError = ex.Message;
                    return;
                }
            }
            try
            {
                // The selection column must be added before binding so the grid creates a column
                // for it.
                AddSelectableColumn(init.ListGrid, dsDataSource);

                // DataSource and DataBind are set and called by reflection, so the grid type only
                // needs members with these names.
                grdType.InvokeMember("DataSource",System.Reflection.BindingFlags.SetProperty,null,init.ListGrid,new object[]{dsDataSource});

                grdType.InvokeMember("DataBind", BindingFlags.InvokeMethod, null, init.ListGrid, null);
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0229 + Tools.GetExceptionMesssage(ex));
            }
		}

        /// <summary>
        /// 绑定自定数据。
        /// 基于性能方面的考虑，程序将不会适用存储过程把自定义数据读取到数据列表。
        /// 系统CentralizedCache定义了“CustomListConfigNames”一个属性，用于存放需要使用自定义数据
        /// 加载的返回数据列表的名称("CustomListConfigNames")。界面在加载时需要判断将要加载的返回
        /// 数据表格是否属于“CustomListConfigNames"中的配置名称之一，是则集合自定义数据，否则只集合
        /// 从数据库查询出来的数据表格。
        /// </summary>
        /// <param name="inDataSet"></param>
        private void BindCustomData(DataSet inDataSet)
        {

            // Takes a DataTable from the application context, if one is there, and removes it so
            // each cached table is used once.
            DataTable dt = AppContext.GetData("CustomListData") as DataTable;
            if (dt == null)
            {
                return;
            }
            AppContext.RemoveData("CustomListData");
            // All queried tables are discarded and the cached table becomes the only one.
            inDataSet.Tables.Clear();
            inDataSet.Tables.Add(dt);
        }
		#endregion

		#region --Events--

        private void frmList_Closed(object sender, System.EventArgs e)
		{
		}

        private void Grid_PageSizeChanged(object sender, gerenalEventAgrs e)
        {

            // Saves the form's PageSize under the list ID and writes the user setting, so the next
            // InitForm reads it back.
            SysPara.AddSysPara(sListMainID, this.PageSize.ToString());
            SysPara.UpdateUserSetting(sListMainID);
        }
		private void frmList_Load(object sender, System.EventArgs e)
		{
			// Without ListDataOnLoad the grid stays empty until something calls ExecuteQuery.
			if (_bListDataOnLoad)		// 根据体系设置
			{
				this.ExecuteQuery();
                //解决 105010 脱敏问题 所以通过后台显示不了 需要前台对显示数据进行解密
                if (this.sListMainID == "档案_VIP客户管理_R")
                {
                    // For this one template the mobile-phone column arrives encrypted. Each value
                    // is decrypted in the bound DTDetail table and the DataSet is reassigned to
                    // refresh the grid.
                    ExPageGrid grid = this.init.ListGrid as ExPageGrid;
                    DataSet dsData = grid.DataGrid.DataSource as DataSet;
                    for (int i = 0; i < dsData.Tables["DTDetail"].Rows.Count; i++)
                    {
                        string strPhoneNo = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(Tools.GetStringColumnValue(dsData.Tables["DTDetail"].Rows[i]["fnarmobilephone"]));
                        dsData.Tables["DTDetail"].Rows[i]["fnarmobilephone"] = strPhoneNo;
                    }
                    grid.DataGrid.DataSource = dsData;
                }
			}
            // Runs after any load query, whether or not data was loaded.
            ClickInitButton();
		}
        #endregion

        #region 设置是否可以多选

        /// <summary>
        /// 设置是否显示查选择列
        /// </summary>
        private bool _bShowCheckBox;
        public bool ShowCheckBox
        {
            get { return _bShowCheckBox; }
            set { _bShowCheckBox = value; }
        }

        /// <summary>
        /// 设置列是否默认选中
        /// </summary>
        private bool _bCheckBoxValue;
        public bool CheckBoxValue
        {
            get { return _bCheckBoxValue; }
            set { _bCheckBoxValue = value; }
        }

        /// <summary>
        /// 添加可选择的列
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="inDataSet"></param>
        private void AddSelectableColumn(System.Windows.Forms.Control grid, DataSet inDataSet)
        {
            // Adds a boolean selection column to the first table. It does nothing when the
            // template does not ask for check boxes or when the grid or DataSet is null.
            if (!_bShowCheckBox)
            {
                return;
            }
            if (grid == null || inDataSet == null)
            {
                return;
            }
            if (inDataSet.Tables.Count > 0)
            {
                DataColumn dtcColumn = new DataColumn(ApplicationConstraints.SelectColumnName, typeof(bool));
                dtcColumn.Caption = _SelectionColumnTitle;
                // Rows already in the table take this default, so every row starts with the same
                // check state.
                dtcColumn.DefaultValue = _bCheckBoxValue;

                inDataSet.Tables[0].Columns.Add(dtcColumn);

                // When rows start checked, a copy of the table is handed to the grid as the
                // selected data so the selection matches the check boxes.
                if (this._bCheckBoxValue && inDataSet.Tables[0].Rows.Count > 0)
                {
                    ((ExPageGrid)grid).SelectedDatas = inDataSet.Tables[0].Copy();
                }
            }
        }

        /// <summary>
        /// 设置是否显示查选择列
        /// </summary>
        private void SetShowCheckBox(string sShowCheckBox)
        {
            // null becomes false through Convert.ToBoolean(null). "" or text such as "1" throws
            // FormatException and also ends false. Only "true" or "false", case-insensitive, is
            // taken as written.
            if (sShowCheckBox == null || sShowCheckBox.Length <= 0)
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

        /// <summary>
        /// 设置列选择列是否默认选择
        /// </summary>
        private void SetCheckBoxValue(string sCheckBoxValue)
        {
            // Same parsing as SetShowCheckBox: only "true", case-insensitive, gives a default
            // check of true.
            if (sCheckBoxValue == null || sCheckBoxValue.Length <= 0)
            {
                CheckBoxValue = false;
            }
            try
            {
                CheckBoxValue = Convert.ToBoolean(sCheckBoxValue);
            }
            catch
            {
                CheckBoxValue = false;
            }

        }

        #endregion

        #region IEditForm 成员

        /// <summary>
        /// Exposes the Init engine to code that works with IEditForm.
        /// </summary>
        public Init FormEngine
        {
            get { return init;}
        }

        public System.Windows.Forms.Form SourceForm
        {
            get { return mainForm; }
        }

        #endregion

        #region 打印和预览

        /// <summary>
        /// 打印
        /// </summary>
        public void Print()
        {
            // Printing needs a container; without one the call does nothing.
            if (_parent == null)
            {
                return;
            }

            string Style = null;
            string StylePath;
            string PrintData = null;
            // bisfile starts true but GetPrintStyle sets it to false on success; bisfile1 is
            // always false after GetPrintData.
            bool bisfile = true;
            bool bisfile1 = false;


            // A missing print-format file or empty grid data stops the job with an error before
            // the container is called.
            if (!GetPrintStyle(out Style, ref bisfile, out StylePath))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230,UFIDA_Retail_Components.RES_STR_INFO_0159, StatusMessageType.Error);
                return;
            }

            if (!GetPrintData(out PrintData, ref bisfile1))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0159, StatusMessageType.Error);
                return;
            }

            try
            {
                // The container receives the data XML, the edited format XML and the format file
                // path.
                _parent.DoPrint(PrintData, bisfile1, Style, bisfile, StylePath);
            }
            catch (Exception ex)
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0231 + ex.Message,UFIDA_Retail_Components.RES_STR_INFO_0159,StatusMessageType.Error);
            }
        }


        /// <summary>
        /// 打印预览
        /// </summary>
        public void PrintPreview()
        {
            // Follows the same steps as Print but calls the container's preview.
            if (_parent == null)
            {
                return;
            }

            string Style = null;
            string StylePath;
            string PrintData = null;
            bool bisfile = true;
            bool bisfile1 = false;

            if (!GetPrintStyle(out Style, ref bisfile, out StylePath))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0232,StatusMessageType.Error);
                return;
            }

            if (!GetPrintData(out PrintData, ref bisfile1))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0232,StatusMessageType.Error);
                return;
            }

            try
            {
                _parent.DoPrintPreview(PrintData, bisfile1, Style, bisfile, StylePath);
            }
            catch (Exception ex)
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0233 + ex.Message,UFIDA_Retail_Components.RES_STR_INFO_0232,StatusMessageType.Error);
            }
        }
		/// <summary>
		/// 显示提示信息 
		/// </summary>
		/// <param name="sInfo"></param>
        private void ShowMessage(string sInfo, string sTitle, StatusMessageType InfoType)
        {
            // The title argument is not shown; Warning and Error get their own boxes and every
            // other type shows an information box.
            switch (InfoType)
            {
                case StatusMessageType.Warning:
                    RetailMessageBox.ShowWarning(sInfo);
                    break;
                case StatusMessageType.Error:
                    RetailMessageBox.ShowError(sInfo);
                    break;
                default:
                    RetailMessageBox.ShowInformation(sInfo);
                    break;
            }
        }

        /// <summary>
        /// 打印设置
        /// </summary>
        public void PrintSetup()
        {
            // Follows the same steps as Print but opens the container's page setup.
            if (_parent == null)
            {
                return;
            }

            string Style = null;
            string StylePath;
            string PrintData = null;
            bool bisfile = true;    // StylePath 是模板文件
            bool bisfile1 = false;  // PrintData 是文件

            if (!GetPrintStyle(out Style, ref bisfile, out StylePath))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0234, StatusMessageType.Error);
                return;
            }

            if (!GetPrintData(out PrintData, ref bisfile1))
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0230, UFIDA_Retail_Components.RES_STR_INFO_0234, StatusMessageType.Error);
                return;
            }

            try
            {
                _parent.DoPageSetup(PrintData, bisfile1, Style, bisfile, StylePath);
            }
            catch (Exception ex)
            {
                ShowMessage(UFIDA_Retail_Components.RES_STR_INFO_0235 + ex.Message,UFIDA_Retail_Components.RES_STR_INFO_0234,StatusMessageType.Error);
            }
        }
		#endregion

        #region 单击初始化按钮

        /// <summary>
        /// 查找初始化按钮并模拟点击
        /// </summary>
        public void ClickInitButton()
        {
            // Reads the InitButtonName attribute from the template and, if that names a Button on
            // this form, sends an Alt+Q keystroke.
            XmlElement docElemnet = configDocument.DocumentElement;
            if (docElemnet==null)
            {
                return;
            }
            if (docElemnet.Attributes["InitButtonName"] == null)
            {
                return;
            }
            string InitButtonName = docElemnet.Attributes["InitButtonName"].Value;
            // A name that does not resolve to a Button does nothing.
            Button btnInit = HandleEventHelper.GetControlByName(InitButtonName, this) as Button;
            if (btnInit != null)
            {
                // Pending messages are handled first. The button object is never called directly;
                // SendKeys delivers Alt+Q to whichever window is active.
                Application.DoEvents();
                SendKeys.Send("%Q");
            }
        }

        #endregion

        #region 界面文字信息读取

        private void CustomApplyUIText()
        {
        }


        private void ApplyUIText()
        {

            // Default caption only; InitForm replaces it with the template caption.
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmList_Text;
        }

        #endregion
    }
}
