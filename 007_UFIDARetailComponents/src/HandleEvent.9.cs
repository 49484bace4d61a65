/*
 * Handles form events for document entry and list screens: it opens a detail-modify dialog, loads
 * setout detail rows into the grid, checks quantities and saves a document. Most methods work on
 * shared state held in InitFormClass (the main form, its detail grid DGrid and its list grid) and
 * in srcForm. Saving builds one DataSet from the header table returned by CreateMainTable and from
 * copies of the grid's detail and auxiliary tables, then tags it with a TemplateID. The DataSet
 * goes either to a Commerce SaveVouch route or to Data.Save, and per-row error text comes back
 * onto the grid. The save then ends with payment, printing, closing or clearing the form, and
 * SaveMain is the entry point that passes no transaction.
 */
using System;
using System.Text;
using UFIDA.Retail.Common;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Windows.Forms;
using System.Data;
using System.Globalization;
using System.Reflection;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Business.Common;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Commerce;
using UFIDA.Retail.Interfaces;


namespace UFIDA.Retail.Components
{
    public partial class HandleEvent
    {
        #region 1
        /// <summary>
        /// Opens the modify dialog for the control named by the element's DetailControlName
        /// attribute, but only when the current grid yields at least one detail row; otherwise a
        /// warning is shown and no dialog opens.
        /// </summary>
        public void ModifyDetail(XmlElement no, Control src)
        {
            string DetailControlName = no.GetAttribute("DetailControlName");
            // Title is a resource key resolved against the current template and the culture named
            // by the UICultureName system parameter; when that gives no text, the control name
            // becomes the dialog title.
            string Title = Tools.GetXMLEventInfoResourceByKey(InitFormClass.TemplateID, no.GetAttribute("Title"), new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
            if (string.IsNullOrEmpty(Title))
            {
                Title = DetailControlName;
            }

            // GetDataGrid returns the list grid or the edit grid depending on the main form, so
            // the check works on either screen; a null table and an empty table both stop here.
            DataTable dt = this.GetDetailTableFromGrid(GetDataGrid());
            if (dt == null || dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0091);
                return;
            }
            frmModify h = new frmModify();
            h.Init(InitFormClass, InitFormClass.TemplateID, DetailControlName, Title);
            // ShowDialog blocks until the dialog closes, so the refresh below runs after any
            // changes made in it.
            h.ShowDialog();
            // Only list forms are refreshed after editing; other forms keep their grid as it is.
            if (this.srcForm is frmList)
            {
                this.RefreshWindow(no, src);
            }
        }
        /// <summary>
        /// Returns the grid holding the rows the user works with. On a form whose runtime type name
        /// is frmList this is the inner DBGrid of the paging list grid; otherwise it is DGrid.
        /// Returns null when InitFormClass or its main form is missing.
        /// </summary>
        public ExUltraGrid GetDataGrid()
        {
            if (InitFormClass == null || InitFormClass.MainForm == null)
            {
                return null;
            }
            //如果是 frmList 则取列表中的表格
            ExUltraGrid GridVouch = null;
            // The test compares only the short type name, so any form class named frmList takes
            // this branch, and ListGrid must then be an ExPageGrid or the cast throws.
            if (InitFormClass.MainForm.GetType().Name == "frmList")
            {
                GridVouch = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
            }
            else
            {
                GridVouch = this.InitFormClass.DGrid;
            }
            return GridVouch;
        }

        /// <summary>
        /// 盘点比价
        /// </summary>
        ///<param name="el">
        ///el 存放   <FunctionName>  <Call Value="CheckInventory"/> </FunctionName> 节点的值
        /// </param>
        /// <param name="src">
        /// src 当前页面上触发此函数的控件
        /// </param>
        public void CheckInventory(XmlElement el, Control src)
        {
            // Neither argument is used; the work is the same as in the parameterless version.
            CheckInventoryNoParam();
        }
        /// <summary>
        /// Fills DGrid with the detail rows of the setout whose code is in the fchrCheckSetoutCode
        /// control. After a first confirmation, a second one may clear the existing detail rows.
        /// The rows are then fetched through SQLSource.GetReferData with the CheckSetoutDetail
        /// template, each fetched row is flagged as selected, and the rows are imported into the
        /// grid.
        /// </summary>
        public void CheckInventoryNoParam()
        {
            Control ctrl = null;
            string CheckSetoutCode = "";
            string xmlParam = "";
            string error = "";
            DataSet defaultDS = new DataSet();
            DataTable tableResult = null;
            ExUltraGrid DetailGrid = new ExUltraGrid();
            ExUltraGrid selectGrid = new ExUltraGrid();
            // Without a fchrCheckSetoutCode control on the source form the method returns
            // silently, before any question is asked.
            ctrl = FindControl("fchrCheckSetoutCode", srcForm);
            if (ctrl == null)
            {
                return;
            }

            // The code is read as the control's RefControl value and becomes the fchrCode filter
            // in the request XML below.
            CheckSetoutCode = HandleEventHelper.GetControlValues(ctrl, "RefControl");

            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0074) == DialogResult.Yes)
            {
                // The runtime type of the grid is kept so that CurrentPage can be read by
                // reflection further down.
                Type t0 = InitFormClass.DGrid.GetType();

                XmlDocument xmlDocument = new XmlDocument();
                ExUltraGrid Grid = InitFormClass.DGrid;

                //过滤掉空行
                FilterEmptyRows(Grid);

                DataSet data = Grid.DataSource as DataSet;
                // The clear question appears only when the grid is bound to a DataSet that already
                // holds detail rows; answering No keeps them, and the fetched rows are imported
                // next to them.
                if (data != null && data.Tables.Contains(ApplicationConstraints.DetailTableName)
                    && data.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0 &&
                    RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0075) == DialogResult.Yes)
                {
                    data.Tables[ApplicationConstraints.DetailTableName].Clear();
                }

                // CurrentPage is read late-bound through InvokeMember and turned into text; the
                // property must return a non-null value for ToString to work.
                string activePageIndex = t0.InvokeMember("CurrentPage",
                                                            BindingFlags.GetProperty,
                                                            null,
                                                            InitFormClass.DGrid,
                                                            null).ToString();

                // Builds the request: a ParentCondition that is always true, one row per page, the
                // page index, the CheckSetoutDetail template and a Where node on fchrCode.
                // Example: code A01 on page 0 gives PageIndex="1" and Value="A01".
                // SecurityElement.Escape turns characters such as <, & and quotes into XML
                // entities, so the code stays inside its attribute.
                xmlParam = "<Data " +
                    " ParentCondition=' 1=1 ' " +
                    " PageSize=\"1\" " +
                    " PageIndex=\"" + ((activePageIndex == "0" || activePageIndex == "0") ? "1" : activePageIndex) + "\"" + " TemplateName='CheckSetoutDetail' ><Where>" +
                    "<Node Name='fchrCode' Value=\"" + System.Security.SecurityElement.Escape(CheckSetoutCode) + "\"/></Where></Data>";

                // Loading the text into an XmlDocument makes malformed XML throw here, before
                // anything is sent; only the document element's OuterXml is passed on.
                xmlDocument.LoadXml(xmlParam);
                SQLSource sql = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                sql.GetReferData(xmlDocument.DocumentElement.OuterXml, defaultDS, out error);

                // Adds the selectable column for the fetched data; the loop below writes
                // SelectColumnName on each fetched row, so this column has to exist first.
                AddSelectableColumn(true, InitFormClass.DGrid, defaultDS);

                selectGrid = InitFormClass.DGrid;
                // Only the first returned table is used.
                if (defaultDS.Tables.Count > 0)
                {
                    tableResult = defaultDS.Tables[0];
                }

                //过滤掉空行
                FilterEmptyRows(selectGrid);

                // Each fetched row is flagged as selected before the import, so all of them arrive
                // in the grid marked selected.
                foreach (DataRow row in tableResult.Rows)
                {
                    row[ApplicationConstraints.SelectColumnName] = true;
                }
                // Empty rows were filtered from the grid just before, so ImportDataRow adds the
                // fetched rows to a grid without blank entries.
                ImportDataRow(selectGrid, tableResult);
            } //end if
        } //end function


        /// <summary>
        /// Reads HasChanged by reflection so that any form type can be asked; a form without that
        /// property counts as unchanged, and the value passes through Convert.ToBoolean.
        /// </summary>
        private bool GetChangedInfo(Form src)
        {
            PropertyInfo p = GetPropertyInfo(src, "HasChanged");
            return p != null && Convert.ToBoolean(p.GetValue(src, null));
        }

        /// <summary>
        /// Returns the detail table bound to DGrid, or null when there is no grid or no data
        /// source. The cast needs the data source to be a DataSet, and the name indexer gives null
        /// when no table has the detail table name.
        /// </summary>
        public DataTable GetDetailTable()
        {
            if (InitFormClass.DGrid == null)
            {
                return null;
            }
            DataSet ds = (DataSet)InitFormClass.DGrid.DataSource;
            if (ds == null)
            {
                return null;
            }
            DataTable detailTable = ds.Tables[ApplicationConstraints.DetailTableName];
            return detailTable;
        }
        /// <summary>
        /// External-call check that every detail row has a positive value in the column named by
        /// the config node's QuantityColumnName attribute. Without a config node or that attribute
        /// the check passes. It stops at the first failing row, with one warning for an empty cell
        /// and another for zero or a negative value; with quantities 3 then 0, it fails on the
        /// second row.
        /// </summary>
        public bool CheckQuantityColumn(object sender, ExternalMethodCallArgs args)
        {
            XmlNode configNode = args.ConfigNode;
            // The detail table comes from the HandleEvent carried in the arguments, not
            // necessarily from this instance.
            DataTable detail = args.HandleEvent.GetDetailTable();
            if (configNode == null || configNode.Attributes["QuantityColumnName"] == null)
            {
                return true;
            }
            string quantityColumnName = configNode.Attributes["QuantityColumnName"].Value;
            foreach (DataRow row in detail.Rows)
            {

                if (row[quantityColumnName] == System.DBNull.Value)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0076);
                    return false;
                }
                double temp = Convert.ToDouble(row[quantityColumnName]);
                if (temp <= 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0077);
                    return false;
                }

            }
            return true;

        }

        #region 保存单据

        /// <summary>
        /// 保存单据
        /// </summary>
        /// <param name="el">
        /// el 存放 <FunctionName> <Call Value="SaveMain"/></FunctionName>节点的值
        /// </param>
        /// <param name="src">
        /// src 当前页面上触发此函数的控件
        /// </param>
        /// <returns></returns>
        public string SaveMainWithTransaction(XmlElement el, Control src, IDbTransaction tran)
        {
            // error receives the result text of the save call and is what the method returns; each
            // early exit returns an empty string instead, and so does a save that reports
            // errorInfo.
            string error = "";

            try
            {
                // GC.Collect runs only when the BaseURI of the element's owner document contains
                // 单据_实盘单.
                if (el.OwnerDocument.BaseURI.Contains("单据_实盘单"))
                {
                    GC.Collect();
                }


                string errorInfo = "";
                // dsTemplateID comes from the DataSource child of the element; it picks the save
                // route and is sent as the TemplateID of the data.
                string dsTemplateID = Tools.GetChildNodeValue(el, "DataSource");
                DataSet ds = new DataSet();
                DataSet defaultDS = null;
                DataTable table1 = null;
                // The inner try shows exceptions from the save steps and sets EexeFunctionError;
                // the outer one only shows the message.
                try
                {
                    //1.检查自定义字段
                    if (el.Attributes["CheckUserDef"] != null && el.Attributes["CheckUserDef"].Value.ToString() == "true")
                    {
                        bool blnReturnCheckUserDef = CheckUserDef();
                        if (!blnReturnCheckUserDef)
                        {
                            return "";
                        }
                    }

                    //2.检查必输项
                    if (el.Attributes["CheckRequireDef"] != null && el.Attributes["CheckRequireDef"].Value.ToString() == "true")
                    {
                        bool blnReturnCheckRequireDef = CheckRequireDef();
                        if (!blnReturnCheckRequireDef)
                        {
                            return "";
                        }
                    }

                    //3.获取表头数据
                    DataTable table = CreateMainTable();
                    // The header table is sent under the name Main.
                    table.TableName = "Main";
                    //2. 无货单保存调整表头ftinSource=0，计划发货日期和客户信息无意义
                    if (dsTemplateID.Equals("Save_RetailVouch_Modify"))
                    {
                        if (table.Columns.Contains("ftinSource") && table.Columns.Contains("fdtmPlanShipmentDate"))
                        {
                            if (table.Rows[0]["ftinSource"].ToString().Equals("0"))
                            {
                                table.Rows[0]["fdtmPlanShipmentDate"] = null;
                            }
                        }
                    }

                    if (InitFormClass.DGrid != null)
                    {
                        // Empty rows are removed from the grid first so they are not copied into
                        // the data being saved.
                        FilterEmptyRows(InitFormClass.DGrid);
                        defaultDS = (DataSet)InitFormClass.DGrid.DataSource;

                        // Copies are sent, not the bound tables, so renaming one to Detail and
                        // adding it to another DataSet leaves the grid's DataSet as it was.
                        table1 = defaultDS.Tables[ApplicationConstraints.DetailTableName].Copy();
                        table1.TableName = "Detail";
                        ds.Tables.Add(table1);
                        if (defaultDS.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                        {
                            DataTable table2 = defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Copy();
                            table2.TableName = ApplicationConstraints.SerialNoTableName;
                            ds.Tables.Add(table2);
                            //如果界面上的 该dt中没有数据 需要置fchrErrorInfo为string.empty的值
                            //fchrErrorInfo用于存放 服务器端对序列号检测的结果
                            for (int index = 0; index < defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; index++)
                            {
                                if (defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                {
                                    if (defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Added
                                        || defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Modified
                                        || defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Unchanged)
                                    {
                                        defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index]["fchrErrorInfo"] = string.Empty;
                                    }
                                }
                            }

                            // The column is added to the grid's table after the copy, so it exists
                            // for the error copy-back that follows a failed save.
                            if (!defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                            {
                                defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Columns.Add("fchrErrorInfo");
                            }

                        }
                        // The SavingCardNOTableName table gets the same copy, error reset and
                        // column addition as the serial-number table.
                        if (defaultDS.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
                        {
                            DataTable tableTmp = defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Copy();
                            tableTmp.TableName = ApplicationConstraints.SavingCardNOTableName;
                            ds.Tables.Add(tableTmp);
                            //如果界面上的 该dt中没有数据 需要置fchrErrorInfo为string.empty的值
                            //fchrErrorInfo用于存放 服务器端对序列号检测的结果
                            for (int index = 0; index < defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Count; index++)
                            {
                                if (defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Columns.Contains("fchrErrorInfo"))
                                {
                                    if (defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Rows[index].RowState == DataRowState.Added
                                        || defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Rows[index].RowState == DataRowState.Modified
                                        || defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Rows[index].RowState == DataRowState.Unchanged)
                                    {
                                        defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Rows[index]["fchrErrorInfo"] = string.Empty;
                                    }
                                }
                            }
                            if (!defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Columns.Contains("fchrErrorInfo"))
                            {
                                defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Columns.Add("fchrErrorInfo");
                            }
                        }
                        // The UnSerialGiftToKenNoTableName table gets the same handling again.
                        if (defaultDS.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName))
                        {
                            DataTable tableTmp = defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Copy();
                            tableTmp.TableName = ApplicationConstraints.UnSerialGiftToKenNoTableName;
                            ds.Tables.Add(tableTmp);
                            //如果界面上的 该dt中没有数据 需要置fchrErrorInfo为string.empty的值
                            //fchrErrorInfo用于存放 服务器端对序列号检测的结果
                            for (int index = 0; index < defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows.Count; index++)
                            {
                                if (defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Columns.Contains("fchrErrorInfo"))
                                {
                                    if (defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows[index].RowState == DataRowState.Added
                                        || defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows[index].RowState == DataRowState.Modified
                                        || defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows[index].RowState == DataRowState.Unchanged)
                                    {
                                        defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows[index]["fchrErrorInfo"] = string.Empty;
                                    }
                                }
                            }
                            if (!defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Columns.Contains("fchrErrorInfo"))
                            {
                                defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Columns.Add("fchrErrorInfo");
                            }
                        }

                    }

                    bool IsCopy = false;
                    // IsCopy is parsed with Convert.ToBoolean, which accepts true or false in any
                    // letter case; any other text throws and is shown by the inner catch.
                    if (el.Attributes["IsCopy"] != null)
                    {
                        IsCopy = Convert.ToBoolean(el.Attributes["IsCopy"].Value);
                    }
                    if (IsCopy)
                    {
                        // AcceptChanges marks every row of the outgoing copies as Unchanged; the
                        // header table is added only later and the grid's own tables are
                        // untouched.
                        ds.AcceptChanges();
                    }

                    bool ContinueWhenNoDetailData = false;
                    if (el.Attributes["ContinueWhenNoDetailData"] != null)
                    {
                        ContinueWhenNoDetailData = Convert.ToBoolean(el.Attributes["ContinueWhenNoDetailData"].Value);
                    }

                    // With no DGrid there is no detail table; unless ContinueWhenNoDetailData is
                    // set, a warning is shown and the save stops.
                    if (table1 == null && !ContinueWhenNoDetailData) //不需要构建
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                        return "";
                    }
                    // No rows, or a single row that HasEmptyRow reports as empty, count as no
                    // detail entered.
                    if (table1.Rows.Count < 1 || (table1.Rows.Count == 1 && HasEmptyRow(InitFormClass.DGrid, table1))) //没有输入明细
                    {
                        if (!ContinueWhenNoDetailData)//不需要继续执行
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                            return "";
                        }
                    }
                    // Without a DataSource template the save has no route, so an error is shown
                    // and EexeFunctionError is set.
                    if (dsTemplateID == "")
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0079);
                        EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                        return "";
                    }
                    if (!GetChangedInfo(srcForm) && srcForm == null)
                    {
                        return "";
                    }

                    // BeforeSave children run in document order. Nodes other than Function are
                    // ignored, and only a Function whose Value is CheckFreeDatas does anything; it
                    // checks the grid's detail table, not the copy.
                    XmlNode BeforeSaveNode = el.SelectSingleNode("BeforeSave");
                    if (BeforeSaveNode != null)
                    {
                        foreach (XmlNode node in BeforeSaveNode.ChildNodes)
                        {
                            switch (node.Name)
                            {
                                case "Function":
                                    if (node.Attributes.GetNamedItem("Value").Value == "CheckFreeDatas")
                                    {
                                        errorInfo = CheckFreeDatas(defaultDS.Tables[ApplicationConstraints.DetailTableName]);
                                    }
                                    break;
                            }

                        }
                    }

                    // Any text returned by CheckFreeDatas stops the save and is appended to the
                    // warning.
                    if (errorInfo != "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + errorInfo);
                        EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                        return "";
                    }

                    // The TemplateID extended property tells the save routine which template to
                    // use; the header table is added after the detail copies.
                    ds.ExtendedProperties.Add("TemplateID", dsTemplateID);
                    ds.Tables.Add(table);

                    //提供零售与ERP(NC/U8)集成过账接口
                    //如果单据模板中 后台返回数据处理中存在Function类别节点名称为 PostToERP，则触发此外部流程函数执行
                    //如果单据模板中 程序可执行文件设置为 ERPPost，也触发此外部流程执行
                    if (dsTemplateID == "Save_InOutVouch_In_NC" || dsTemplateID == "Save_InOutVouch_Out_NC"
                        || (Tools.GetStringSysPara("BackSystem") == "NC5X" && SysPara.GetString("StoreType") == "直营店" && (dsTemplateID == "Save_OtherIn" || dsTemplateID == "Save_OtherOut")))
                    {
                        //暂时保留流程
                        Commerce.Commerce commerceSaveVouch = new UFIDA.Retail.Commerce.Commerce();
                        // GetTemplateID turns the save template into the voucher template name
                        // that is used to build the XML.
                        XmlHelper _xmlhelper = UFIDA.Retail.Commerce.XmlHelper.Instance;
                        // SaveVouch fills error and errorInfo; when errorInfo is not empty, the
                        // block below parses error as XML that describes the rows.
                        commerceSaveVouch.SaveVouch(_xmlhelper.GetXmlFromDataSet(ds, GetTemplateID(dsTemplateID)), ref error, ref errorInfo);
                        try
                        {
                            if (errorInfo != string.Empty)//非空，就应该进行错误行的显示
                            {
                                string errMsg = error;
                                if (errMsg != string.Empty)
                                {
                                    // The returned XML is read back into a DataSet so that its
                                    // per-row fchrErrorInfo can be copied onto the grid's
                                    // serial-number rows. Rows are paired by index, and a row is
                                    // copied only when it is present (not deleted) in both tables.
                                    DataSet failedDs = UFIDA.Retail.Commerce.XmlHelper.Instance.GetDataSetFromXml(errMsg);
                                    if (defaultDS != null && defaultDS.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                                    {
                                        //fchrErrorInfo用于存放 服务器端对序列号检测的结果
                                        for (int index = 0; index < defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; index++)
                                        {
                                            if (defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo")
                                                && failedDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                            {
                                                if (defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Added
                                                    || defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Modified
                                                    || defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Unchanged)
                                                {
                                                    if (failedDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Added
                                                    || failedDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Modified
                                                    || failedDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Unchanged)
                                                    {
                                                        defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index]["fchrErrorInfo"] = failedDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[index]["fchrErrorInfo"];
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // ds is replaced by the parsed result; exceptions in this
                                    // block are swallowed, so errorInfo still reaches the checks
                                    // below.
                                    ds = failedDs;
                                }
                            }
                        }
                        catch
                        {

                        }
                    }
                    else
                    {

                        // Default route: the built DataSet goes to Data.Save.
                        Data data = new Data();

                        // Only for an owner document whose BaseURI ends with 单据_其他出库单_E.xml, the
                        // notUpdateChangeNo flag is sent in the DataSet's extended properties.
                        if (el.OwnerDocument.BaseURI.EndsWith("单据_其他出库单_E.xml"))
                        {
                            ds.ExtendedProperties.Add("notUpdateChangeNo", true);
                        }

                        // A caller's transaction is attached only when one is given; SaveMain
                        // passes null.
                        if (tran != null)
                        {
                            data.Transaction = tran;
                        }

                        // The outgoing ds is the one read below: when the save reports errorInfo,
                        // per-row fchrErrorInfo is taken from its serial-number table by index.
                        data.Save("<u/>", ds, ref error, ref errorInfo);

                        // The copy-back runs only when the grid has a serial-number table and both
                        // tables carry fchrErrorInfo, and each row must be present in both.
                        if (errorInfo != string.Empty)
                        {
                            if (defaultDS != null && defaultDS.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                            {
                                //fchrErrorInfo用于存放 服务器端对序列号检测的结果
                                for (int index = 0; index < defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; index++)
                                {
                                    if (defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo")
                                        && ds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                    {
                                        if (defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Added
                                        || defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Modified
                                        || defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Unchanged)
                                        {
                                            if (ds.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Added
                                        || ds.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Modified
                                        || ds.Tables[ApplicationConstraints.SerialNoTableName].Rows[index].RowState == DataRowState.Unchanged)
                                            {
                                                defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Rows[index]["fchrErrorInfo"] = ds.Tables[ApplicationConstraints.SerialNoTableName].Rows[index]["fchrErrorInfo"];
                                            }
                                        }
                                    }
                                }
                            }
                        }

                    }

                    string primaryKeyValue = "";
                    string noValue = "";
                    XmlElement xmlElementShouKuan = (XmlElement)el.SelectSingleNode("收款");
                    // By default the grid is cleared after a save; ClearDataGrid can turn this
                    // off, and the payment step can decide it too.
                    bool clearDataGrid = true;
                    if (el.Attributes["ClearDataGrid"] != null)
                    {
                        clearDataGrid = Tools.GetBoolAttribute(el, "ClearDataGrid");
                    }
                    // Error text longer than 4000 characters is cut to its first 4000 characters
                    // in the warning.
                    if (errorInfo != "")
                    {
                        if (errorInfo.Length > 4000)
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + errorInfo.Substring(0, 4000));
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + errorInfo);
                        }
                        EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                        return "";
                    }
                    else
                    {
                        //显示成功信息
                        if (xmlElementShouKuan != null)
                        {
                            //根据摘要属性名称获取摘要值
                            GetPrimaryKeyAndNo(error, "fchrRetailVouchID", "fchrCode", ref primaryKeyValue, ref noValue);
                            // With a 收款 child, the new voucher's fchrRetailVouchID and fchrCode
                            // are read from the save result and payment runs; its outcome decides
                            // whether the grid is cleared, and the usual save message is not
                            // shown.
                            clearDataGrid = SaveGathering(xmlElementShouKuan, primaryKeyValue, noValue, ref errorInfo); //执行收款操作
                        }
                        else
                        {
                            bool CustomMessage = false;
                            if (el.Attributes["CustomMessage"] != null)
                            {
                                CustomMessage = Tools.GetBoolAttribute(el, "CustomMessage");
                            }
                            if (!CustomMessage)
                            {
                                // The standard result message appears unless CustomMessage is set.
                                ShowSaveResult(error, el);
                            }
                        }
                    }

                    // A Print child prints after the save: the key named by its PrimaryKey
                    // attribute is read from the result and written back to the element as
                    // PrimaryKeyVaule, and only PrintPosV2 is handled here.
                    XmlElement xmlElementPrint = (XmlElement)el.SelectSingleNode("Print");
                    if (xmlElementPrint != null)
                    {
                        string strPrintName = Tools.GetStringAttribute(xmlElementPrint, "Value");
                        string strPrimaryKey = Tools.GetStringAttribute(xmlElementPrint, "PrimaryKey");
                        //根据摘要属性名称获取摘要值
                        GetPrimaryKeyAndNo(error, strPrimaryKey, "fchrCode", ref primaryKeyValue, ref noValue);

                        xmlElementPrint.SetAttribute("PrimaryKeyVaule", primaryKeyValue);

                        if (strPrintName == "PrintPosV2")
                        {
                            PrintPosV2(xmlElementPrint, src);
                        }
                    }

                    table = null;

                    // The flag is reset on the form that holds the triggering control, so that
                    // form no longer reports unsaved changes.
                    Form mainForm = src.FindForm();
                    if (mainForm is IEditForm)
                    {
                        ((IEditForm)mainForm).HasChanged = false;
                    }

                    //判断是否关闭窗口 在执行关闭的情况下
                    string MainFormPrimaryKeyValue = GetMainFormPrimaryKeyValue();
                    // A copied document is closed after it is saved.
                    if (IsCopy)
                    {
                        this.QuitClick(null, null); //复制功能会打开新窗口，故复制保存时会关闭原窗口
                    }

                    // A form that has a primary key value closes unless an IsClose attribute says
                    // false. Otherwise the form stays open and, when clearDataGrid is true, is
                    // cleared for the next entry.
                    if (MainFormPrimaryKeyValue != null && MainFormPrimaryKeyValue.Length > 0)
                    {
                        if (el.Attributes["IsClose"] == null) //此开关决定保存完成是否关闭（如果是流水录入，不关闭，如果是采购入库单等关闭）
                        {
                            this.QuitClick(null, null);
                        }
                        else
                        {
                            // IsClose is also parsed with Convert.ToBoolean.
                            bool isClose = Convert.ToBoolean(el.Attributes["IsClose"].Value);

                            if (isClose)
                            {
                                this.QuitClick(null, null);
                            }
                        }
                    }
                    else
                    {
                        //清空当前的 表格内容 如果存在

                        if (clearDataGrid)
                        {
                            // Clears the bound tables themselves, which empties the grid; each
                            // auxiliary table is cleared only when present.
                            defaultDS.Tables[ApplicationConstraints.DetailTableName].Clear();
                            if (defaultDS.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                            {
                                defaultDS.Tables[ApplicationConstraints.SerialNoTableName].Clear();
                            }
                            if (defaultDS.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
                            {
                                defaultDS.Tables[ApplicationConstraints.SavingCardNOTableName].Clear();
                            }
                            if (defaultDS.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName))
                            {
                                defaultDS.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Clear();
                            }

                            //清空当前单据的表头
                            ClearControlValue();
                            // The DataSet that was sent is disposed only on this path.
                            ds.Dispose();
                        }

                        //这里要把有改动标志置为false，不然的话就会copy上一张单据的内容了
                        //避免把源窗口的HasChanged赋给新生成的窗口，判断窗口类型
                        if (mainForm is IEditForm)
                        {
                            ((IEditForm)mainForm).HasChanged = false;
                        }

                        //单据编辑框默认光标设置在第一个控件上
                        FocusFirstEditMainControl(SourceForm);
                    }
                }
                catch (System.Exception ex)
                {
                    // Sets EexeFunctionError, as the other failure exits do, and then shows the
                    // exception text.
                    EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                    RetailMessageBox.ShowError(ex.Message);
                }

            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
            // After an exception, the value returned is whatever error held at that point.
            return error;


        }

        /// <summary>
        /// Saves with no external transaction.
        /// </summary>
        public string SaveMain(XmlElement el, Control src)
        {
            return SaveMainWithTransaction(el, src, null);
        }


        /// <summary>
        /// 根据名称获取对应的TempID
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        private string GetTemplateID(string name)
        {
            // Maps a save template name to the voucher template name used by the Commerce XML
            // helper; any other name gives an empty string.
            string templateId = string.Empty;

            switch (name)
            {
                case "Save_InOutVouch_In_NC":
                    templateId = "StockInVouch";
                    break;
                case "Save_InOutVouch_Out_NC":
                    templateId = "StockOutVouch";
                    break;
                case "Save_OtherIn":
                    templateId = "OtherInVouch";
                    break;
                case "Save_OtherOut":
                    templateId = "OtherOutVouch";
                    break;
            }

            return templateId;
        }



        /// <summary>
        /// Runs the payment step chosen by GetReceiveMethod for a voucher that was just saved and
        /// returns whether the grid may be cleared. Method 0 saves a gathering voucher for the
        /// amount and links it to the voucher; method 1 only prints a receipt when
        /// RetailVouchPrintAfterSave is set. Method 2 collects payment through PayMoney and deletes
        /// the voucher if that fails, and any other value returns false with no message.
        /// </summary>
        private bool SaveGathering(XmlElement Node, string fchrRetailVouchID, string fchrRetailReceiptNo, ref string ErrDesc)
        {
            string error = "";

            string primaryKeyValue = "";
            string noValue = "";
            int iReceiveMethod = GetReceiveMethod();
            // The 收款金额 attribute names a control and, optionally, a property; getOwnMoney reads
            // the amount from them.
            string UserInput = Tools.GetStringAttribute(Node, "收款金额");
            double ownMoney = getOwnMoney(UserInput);
            bool success = false;
            string strPrinterType = "";
            string strPosPrintName = "";
            strPrinterType = Tools.GetStringSysPara("PrinterType");

            switch (iReceiveMethod)
            {
                case 0://立即收款
                    success = SaveGatheringVouch(ownMoney, fchrRetailVouchID, ref error, ref ErrDesc);
                    if (!success)
                    {
                        return false;
                    }
                    // The id of the new gathering voucher is read from the save result and stored
                    // on the retail voucher; success then depends on that update.
                    GetPrimaryKeyAndNo(error, "fchrGatheringVouchID", "fchrCode", ref primaryKeyValue, ref noValue);
                    success = UpdateRetailVouch(fchrRetailVouchID, primaryKeyValue);
                    break;
                case 1:
                    success = true;
                    if (Tools.GetBoolColumnValue(Tools.GetStringSysPara("RetailVouchPrintAfterSave")))
                    {
                        //判断
                        if (Tools.GetStringSysPara("PosPrintName") == "")
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0035);
                            // When PosPrintName is empty, a warning appears but the method returns
                            // true, so the grid can still be cleared and no success message is
                            // shown.
                            return true;
                        }
                        // PrinterType 1 selects the _C receipt layout.
                        if (strPrinterType == "1")
                        {
                            strPosPrintName = "LSDBackPrintReceiptWithoutPayment_C";//新票据打印
                        }
                        else
                        {
                            strPosPrintName = "LSDBackPrintReceiptWithoutPayment";
                        }
                        string strValue = fchrRetailVouchID;
                        PrintReceipt.Print(strPosPrintName, strValue);
                    }
                    break;
                case 2:
                    success = PayMoney(Node, ownMoney, fchrRetailVouchID, ref primaryKeyValue, ref noValue);
                    if (!success)
                    {
                        // When payment fails, the saved voucher is deleted through the
                        // Delete_RetailVouch template keyed on 主表id; DeleteVoucher does not use
                        // its last argument.
                        DeleteVoucher(fchrRetailVouchID, "Delete_RetailVouch", "主表id", "删除未收款或退款的单据");
                    }
                    break;
            }
            if (success)
            {
                // Shows the receipt number and, only when a gathering voucher number exists, a
                // second formatted part; with an empty noValue only the receipt number appears.
                RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0082, fchrRetailReceiptNo, noValue == "" ? "" : string.Format(UFIDA_Retail_Components.RES_STR_INFO_0083, noValue)));
            }
            return success;
        }
        /// <summary>
        /// Deletes one record: builds a Main table with one row that holds the key under
        /// sMainKeyName and tags the DataSet with the delete template. It does nothing if the key,
        /// the template or the key name is null or empty, and it does not read strResult or
        /// strError; only exceptions are shown.
        /// </summary>
        private void DeleteVoucher(string sMainKey, string sTemplate, string sMainKeyName, string sTitle)
        {
            if (sMainKey == null || sMainKey.Length <= 0 ||
                sTemplate == null || sTemplate.Length <= 0 ||
                sMainKeyName == null || sMainKeyName.Length <= 0)
            {
                return;
            }
            string strResult = "";
            string strError = "";
            try
            {
                DataSet dsData = new DataSet("Main");
                DataTable dtMain = new DataTable("Main");
                dtMain.Columns.Add(new DataColumn(sMainKeyName, typeof(string)));
                DataRow newRow = dtMain.NewRow();
                newRow[sMainKeyName] = sMainKey;
                dtMain.Rows.Add(newRow);
                dsData.Tables.Add(dtMain);
                dsData.ExtendedProperties.Add("TemplateID", sTemplate);

                Data data = new Data();
                data.Delete("<Data/>", dsData, ref strResult, ref strError);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0084 + ex.Message);
            }
        }
        /// <summary>
        /// Reads an amount from text such as fdcmLocalActualIncome.Value, where the part before the
        /// dot names the control and the part after it the property. The property defaults to
        /// ControlValue when there is no dot, and also when there is more than one dot, with the
        /// first segment used as the control name. A missing control or text that cannot be parsed
        /// gives 0.
        /// </summary>
        private double getOwnMoney(string sControlDesc)
        {
            string[] controlDesc = sControlDesc.Split('.'); // fdcmLocalActualIncome.Value
            string property = "ControlValue";
            if (controlDesc.Length == 2)
            {
                property = controlDesc[1];
            }
            Control ctrl = FindControl(controlDesc[0], srcForm); //fdcmLocalActualIncome
            string strValue = "";
            if (ctrl != null)
            {
                PropertyInfo info = GetPropertyInfo(ctrl, property);
                strValue = GetPropertyValue(ctrl, info);
            }
            try
            {
                // double.Parse uses the current culture, so the decimal separator must match it;
                // under a culture that uses a dot, 12.50 parses as 12.5.
                return double.Parse(strValue);
            }
            catch
            {
                return 0.0d;
            }
        }

        #endregion
        #endregion
    }


}
