/*
 * Holds event handlers that the retail form framework calls, through ExternalMethodCallArgs or
 * standard form events, to adjust voucher, list and query forms. Initializer methods store state
 * on a form or hook its Shown or FormClosed event, and the hooked handler does the work once the
 * form is visible: it clicks a toolbar button, loads a date or locks reference fields. Query
 * handlers read the list form's WhereAs XML, rewrite selected Node elements (often into SQL
 * fragments built with Changeid), and write the XML back. Other methods load one voucher into a
 * modal form, fill a warehouse reference, recompute line amounts, pick a reference template by
 * back-office system, and copy a business type into a reference control.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Xml;
using System.Xml.Serialization;

using UFIDA.Retail.BarcodeInput;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;

using GL = UFIDA.Retail.Business.Common.GetLocalMessageHelper;

namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// 创建时间：2008-09-04
        /// 展示收款单数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ShowData(object sender, ExternalMethodCallArgs args)
        {
            // The detail table of the calling voucher has to exist and hold at least one row.
            // Otherwise the same warning is shown and no form is opened.
            DataTable dt = args.HandleEvent.GetDetailTable();
            if (dt == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0066);
                return;
            }
            if (dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0066);
                return;
            }
            Control ctrl = sender as Control;
            // The receipt key is looked up on the caller's own form, so the sender is expected to
            // be a control placed on that form.
            Form frm = ctrl.FindForm();
            //根据TAG值，找到控件id值 所需的的控件
            Control vatrol = HandleEventHelper.FindControl("fchrGatheringVouchID", frm);//找fchrGatheringVouchID字段

            // The control found by field name is read through IValueControl, and its ControlValue
            // becomes the KeyValue of the load request below.
            IValueControl id = vatrol as IValueControl;
            //主窗体展示
            frmMain MF = new frmMain(frm, "单据_收款单_R");

            DataSet ds = new DataSet();
            string where = "";
            // The data source uses the "SysConn" system parameter as its connection string.
            // SQLSource fills ds from an XML request that names the template and the key.
            SQLSource sqlsource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());

            HandleEvent h = new HandleEvent();

            //frmmain窗体展示，大小设置等
            MF.StartPosition = FormStartPosition.CenterParent;
            // The dialog is given a fixed 740 by 400 size and is centred on the calling form.
            MF.Width = 740;
            MF.Height = 400;

            // 获取到集合ds
            sqlsource.GetOneVoucherData("<Root TemplateName='gatheringvouch' KeyValue='" + id.ControlValue + "'/>", ds, out where);
            try
            {
                // Binding fills the controls of the new main form from ds using the same template
                // name it was created with. If binding fails, the error is logged, a warning is
                // shown and the form is never displayed.
                h.DataBindAll(ds, MF, "单据_收款单_R");
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0067);
                return;
            }
            // HasChanged is cleared after binding, so the values just loaded do not count as user
            // edits.
            MF.HasChanged = false;
            MF.ShowDialog();
        }

        /// <summary>
        /// 重写方法：展示出库单数据时要求仓名赋值用到--出库单审核修改
        /// </summary> 
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void DRPWarehouseName(object sender, ExternalMethodCallArgs args)
        {
            // Every step, including the query, runs inside one try. If the voucher has no matching
            // warehouse, Rows[0] throws, the message is logged and the reference control keeps its
            // earlier values.
            try
            {
                Control control = sender as Control;
                Form fm = control.FindForm();
                Control VouchvatrolID = HandleEventHelper.FindControl("fchrOutVouchID", fm);
                ExLabel id = VouchvatrolID as ExLabel;
                Control v1 = HandleEventHelper.FindControl("fchrRequireWarehouseID", fm);
                RefControl vID = v1 as RefControl;
                // 以前传回来的RefName  RefNo  和ID取出来都是ERP的仓管名称 编码 和主键，这样导致显示出来的仓管名字都是全部出库单中的ERP名字，
                String ControlId = id.ControlValue;
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append("select fchrWhCode, fchrWhName, fchrWarehouseID from vwMyWarehouses ");
                // Single quotes in the voucher id are doubled before it goes into the SQL text.
                // The inner select picks the required warehouse of that voucher, and the view then
                // supplies its code, name and key.
                sb.AppendFormat(" Where fchrWarehouseID in (select fchrRequireWarehouseID from viewinoutvouch where fchrinoutvouchid='{0}'); ", ControlId == null ? null : ControlId.Replace("'", "''"));
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sb.ToString());
                // The column positions follow the select list: 2 is fchrWarehouseID, 0 is
                // fchrWhCode and 1 is fchrWhName. Values are set through HandleEvent rather than
                // directly on the control.
                args.HandleEvent.SetControlProperty(vID, "ControlValue", Tools.GetStringColumnValue(ds.Tables[0].Rows[0][2]));
                args.HandleEvent.SetControlProperty(vID, "RefNo", Tools.GetStringColumnValue(ds.Tables[0].Rows[0][0]));
                args.HandleEvent.SetControlProperty(vID, "RefName", Tools.GetStringColumnValue(ds.Tables[0].Rows[0][1]));
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        /// <summary>
        /// 关闭窗体事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void BillClosed(object sender, FormClosedEventArgs e)
        {
            Form fm = sender as Form;
            // The owner is expected to be present. Only an owner made fully transparent (Opacity
            // 0) is restored and closed together with this form, and a visible owner stays open.
            if (fm.Owner.Opacity == 0)
            {
                fm.Owner.Opacity = 1;
                fm.Owner.Close();
            }
        }

        /// <summary>
        /// 查询窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void QueryInitialized(object sender, ExternalMethodCallArgs args)
        {
        }

        private void QueryClosed(object sender, FormClosedEventArgs e)
        {
            frmQuery frmQuery1 = sender as frmQuery;
            // OK and cancel are told apart by the query form's SelectButton text. After OK the
            // owner's Opacity is set, and after any other result a hidden owner is closed.
            if (frmQuery1.SelectButton.Equals("OK"))//返回OK
            {
                frmQuery1.Owner.Opacity = 100;
            }
            else//返回CANCEL
            {
                if (frmQuery1.Owner.Opacity == 0)
                {
                    frmQuery1.Owner.Close();
                    frmQuery1.Owner.Opacity = 1;
                }
            }
        }

        /// <summary>
        /// 卖场库存查询初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ItemInitialized(object sender, ExternalMethodCallArgs args)
        {

            Form fm = sender as Form;
            // The button click is deferred to the Shown event, so it runs only after the form has
            // been displayed.
            fm.Shown += new EventHandler(ItemInitialized_Shown);
        }

        public void ItemInitialized_Activated(object sender, EventArgs e)
        {
            Form frm = sender as Form;
            // The click fires only while the form is fully transparent, which ties this handler to
            // forms opened hidden.
            if (frm.Opacity == 0)
            {
                //查询按钮
                Control ctl = HandleEventHelper.FindControlFromMainForm("TBAR277", frm);
                ExButton button = ctl as ExButton;
                button.PerformClick();
            }


        }
        public void ItemInitialized_Shown(object sender, EventArgs e)
        {
            Form frm = sender as Form;
            //查询按钮
            Control ctl = HandleEventHelper.FindControlFromMainForm("TBAR277", frm);
            ExButton button = ctl as ExButton;
            // The button is looked up through the main form by its control name "TBAR277" and
            // pressed as if clicked.
            button.PerformClick();
        }

        /// <summary>
        /// 链接单据窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void BillInitialized(object sender, ExternalMethodCallArgs args)
        {
            Form fm = sender as Form;
            // The sender is expected to be a frmList. When it was opened from another list form,
            // it inherits that form's ParentCondition, so both lists share the same filter.
            if ((fm as frmList).SourceForm is frmList)
            {
                (fm as frmList).ParentCondition = ((fm as frmList).SourceForm as frmList).ParentCondition;
            }

            // The automatic "TBAR273" click is queued for Shown, after the inherited condition is
            // in place.
            fm.Shown += new EventHandler(BillInitialized_Shown);
        }

        public void BillInitialized_Activated(object sender, EventArgs e)
        {

            Form frm = sender as Form;
            if (frm.Opacity == 0)
            {
                //开窗按钮
                Control ctl = HandleEventHelper.FindControlFromMainForm("TBAR273", frm);
                ExButton button = ctl as ExButton;
                // As in ItemInitialized_Activated, the click happens only while the form's Opacity
                // is 0.
                button.PerformClick();
            }
        }
        public void BillInitialized_Shown(object sender, EventArgs e)
        {
            Form frm = sender as Form;
            //开窗按钮
            Control ctl = HandleEventHelper.FindControlFromMainForm("TBAR273", frm);
            ExButton button = ctl as ExButton;
            // There is no opacity check here, so the button is pressed every time this handler
            // runs.
            button.PerformClick();
        }

        /// <summary>
        /// 判断档数
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool GridSelectRow(object sender, ExternalMethodCallArgs args)
        {
            // The method returns true when at least one row is checked and false when none is. A
            // false result also shows a warning.
            bool result = true;

            try
            {
                //取界面设置的bool控件
                Control ctrl = sender as Control;
                // The sender is replaced by its containing form, and that form is expected to be a
                // frmList.
                sender = ctrl.FindForm();
                frmList voucherForm = sender as frmList;
                Control BALIsSelect = HandleEventHelper.FindControl("fbitIsSelectNull", voucherForm);
                /*主单*/
                ExPageGrid TopList = (voucherForm as frmList).Init.ListGrid as ExPageGrid;
                /*明细*/
                ExUltraGrid VoucherRowBotList = TopList.DataGrid;
                // dtCheckDatas of the inner grid is the table that gets scanned for checked rows.
                DataTable DetailTableTemp = VoucherRowBotList.dtCheckDatas;

                if (DetailTableTemp.Rows.Count == 0)
                {
                    result = false;
                }
                else
                {
                    string strSelectColumnName = ApplicationConstraints.SelectColumnName;
                    // The scan stops at the first row whose select column is true. If no row is
                    // true, result keeps the last row's false value.
                    for (int i = 0; i < DetailTableTemp.Rows.Count; i++)
                    {
                        result = Tools.GetBoolColumnValue(DetailTableTemp.Rows[i][strSelectColumnName]);
                        if (result == true)
                        {
                            break;
                        }
                    }
                }
                if (!result)
                {

                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0068);
                }
            }
            catch
            {
                // Any exception counts as a valid selection, so errors while scanning do not block
                // the caller.
                result = true;
            }
            return result;
        }

        /// <summary>
        /// 要货单选择上级仓库时，弹出提示界面，让用户可以选择要货的日期或商品
        /// </summary>
        /// <param name="sender"></param>
        ///<param name="args"></param>
        public void QueryListFormInitialized(object sender, ExternalMethodCallArgs args)
        {
            Form fm = sender as Form;
            // The template rewrite and button click are deferred until the form is shown.
            fm.Shown += new EventHandler(QueryListFormInitialized_Shown);
        }

        /// <summary>
        /// 要货单选择上级仓库时，弹出提示界面，让用户可以选择要货的日期或商品
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void QueryListFormInitialized_Shown(object sender, EventArgs e)
        {
            try
            {
                Form frm = sender as Form;
                //开窗按钮
                Control ctl = HandleEventHelper.FindControlFromMainForm("TBAR273", frm);

                // The list form's template DOM is edited in place, so the changed InitParams apply
                // to the window that the "TBAR273" click opens afterwards.
                XmlElement root = (XmlElement)((frmList)frm).init.dom.DocumentElement.SelectSingleNode("DetailControl");
                foreach (XmlElement node in ((XmlElement)root).ChildNodes)
                {
                    XmlElement node1 = (XmlElement)node.SelectSingleNode("Name");
                    // Only the DetailControl child whose Name Value is "ftinVouchSource" is
                    // changed, and its Condition attribute chooses the new option list.
                    if (node1.Attributes["Value"].Value == "ftinVouchSource")
                    {
                        XmlElement cs = (XmlElement)node.SelectSingleNode("Condition");
                        string condition = cs.Attributes["Value"].Value;
                        if (condition == "LeagueShopTransfer")
                        {
                            XmlElement initParams = (XmlElement)node.SelectSingleNode("InitParams");
                            // With "LeagueShopTransfer" the list gets two entries, each a resource
                            // text followed by a number (0 and 1) and separated by '#'. With
                            // "NoLeagueShopTransfer" only the first entry with 0 remains.
                            initParams.Attributes["Value"].Value = string.Format("{0},0#{1},1", UFIDA_Retail_InputData.RES_STR_INFO_0158, UFIDA_Retail_InputData.RES_STR_INFO_0159);
                        }
                        else if (condition == "NoLeagueShopTransfer")
                        {
                            XmlElement initParams = (XmlElement)node.SelectSingleNode("InitParams");
                            initParams.Attributes["Value"].Value = string.Format("{0},0", UFIDA_Retail_InputData.RES_STR_INFO_0158);
                        }
                    }
                }

                ExButton button = ctl as ExButton;
                // An exception anywhere above, such as a missing node or attribute, is swallowed
                // by the empty catch, and the button is then not pressed.
                button.PerformClick();
            }
            catch
            {

            }
        }



        /// <summary>
        /// 要求更新窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void U8OutUpdateInitialized(object sender, ExternalMethodCallArgs args)
        {
            Form fm = sender as Form;
            // The work runs on Shown, after the form's data is already in place.
            fm.Shown += new EventHandler(U8OutUpdateInitialized_Shown);

        }

        /// <summary>
        /// 要求更新窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void U8OutUpdateInitialized_Shown(object sender, EventArgs e)
        {
            frmMain frm = sender as frmMain;
            // The date and grid steps run only when the form caption is exactly "要货申请单". Every
            // early return in that block also skips clearing HasChanged and locking the reference
            // fields below.
            if (frm.Text == "要货申请单")
            {
                FrmRequireVouchDatePicker FRV = new FrmRequireVouchDatePicker();
                FRV.StockQuantity(frm, false);


                Control Control = HandleEventHelper.FindControl("fdtmTempRequireDate", frm);
                ExUltraGrid DataGrid = HandleEventHelper.FindControl("NAME382", frm) as ExUltraGrid;
                if (Control == null)
                {
                    return;
                }
                // The picker's Tag is "1" only while its ControlValue is being assigned, and is
                // set back to "0" afterwards.
                Control.Tag = "1";
                ExDatePicker ID = Control as ExDatePicker;
                DataSet ds = DataGrid.DataSource as DataSet;
                DataTable table = ds.Tables["DTDetail"];
                if (table.Rows.Count == 0)
                {
                    return;
                }
                if (!table.Columns.Contains("fdtmRequireDate"))
                {
                    return;
                }

                // When the detail table ends with an empty row, the backward scan starts one row
                // earlier. For 5 rows with a trailing empty row, i starts at 3 instead of 4.
                bool IsEmptyRow = HandleEvent.HasEmptyRow(table);
                int IsEmptyCount = 1;
                if (IsEmptyRow == true)
                {
                    IsEmptyCount = 2;
                }
                // The scan walks backwards and stops at the first row not marked Deleted, so the
                // picker shows the required date of the last real line.
                for (int i = table.Rows.Count - IsEmptyCount; i >= 0; i--)
                {
                    if (table.Rows[i].RowState != DataRowState.Deleted)
                    {
                        ID.ControlValue = Tools.GetStringColumnValue(table.Rows[i]["fdtmRequireDate"]);
                        break;
                    }
                }
                Control.Tag = "0";
            }

            // HasChanged is cleared so that the values filled in on open do not count as unsaved
            // edits.
            frm.HasChanged = false;
            //设置仓管和供应商 或者销售类型只能取一个字段有值
            RefControl fchrRequireWarehouseID = HandleEventHelper.FindControl("fchrRequireWarehouseID", frm) as RefControl;
            RefControl fchrVenID = HandleEventHelper.FindControl("fchrVenID", frm) as RefControl;
            RefControl fchrSaleTypeID = HandleEventHelper.FindControl("fchrSaleTypeID", frm) as RefControl;
            // The lock applies only when both the warehouse and vendor references exist. A vendor
            // value disables the warehouse, and a warehouse value disables the vendor and, if
            // present, the sale type.
            if (fchrRequireWarehouseID != null && fchrVenID != null)
            {
                if (fchrVenID.ControlValue != "")
                {
                    fchrRequireWarehouseID.EnableControl = "False";
                }

                if (fchrRequireWarehouseID.ControlValue != "")
                {
                    fchrVenID.EnableControl = "False";
                    if (fchrSaleTypeID != null)
                    {
                        fchrSaleTypeID.EnableControl = "False";
                    }

                }
            }
        }


        /// <summary>
        /// 要求更新窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void OutUpdateInitialized(object sender, ExternalMethodCallArgs args)
        {
            Form fm = sender as Form;
            fm.Shown += new EventHandler(OutUpdateInitialized_Shown);
        }

        /// <summary>
        /// 要求更新窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void OutUpdateInitialized_Shown(object sender, EventArgs e)
        {
            frmMain frm = sender as frmMain;
            // HasChanged is cleared before any other step, so it is cleared even when the caption
            // check below fails.
            frm.HasChanged = false;

            Form fm = (sender as Control).FindForm();
            ExComboBox combox = null;
            // The combo box is rebuilt only for captions that contain either of the two spellings
            // of the store-out voucher title.
            if ((fm as frmMain).Text.Contains("店存出库单") || (fm as frmMain).Text.Contains("店存出庫單"))
            {
                combox = HandleEventHelper.FindControl("fchrVouchTypeName", fm) as ExComboBox;
                if (combox == null)
                {
                    return;
                }
                ExTextBox text = HandleEventHelper.FindControl("fbitConsult", fm) as ExTextBox;
                XmlDocument doc = new XmlDocument();
                // The third option, "采购退货" with value 4, is offered only when
                // PurchaseDirectDeliver is on and fbitConsult is missing or not "1". All other
                // cases get the two-option list.
                if (SysPara.GetBoolean("PurchaseDirectDeliver"))
                {
                    if (text == null || text.ControlValue != "1")
                    {
                        doc.LoadXml(string.Format("<InitParams Type='ARRAY' Value='{0},1#{1},2#{2},4' />", "退回上级", "店间调货", "采购退货"));
                    }
                    else
                    {
                        doc.LoadXml(string.Format("<InitParams Type='ARRAY' Value='{0},1#{1},2' />", "退回上级", "店间调货"));
                    }
                }
                else
                {
                    doc.LoadXml(string.Format("<InitParams Type='ARRAY' Value='{0},1#{1},2' />", "退回上级", "店间调货"));
                }

                XmlElement InitParams = doc.DocumentElement;
                // The combo box is reinitialized from the InitParams element, whose Value holds
                // entries separated by '#', each a text and a number separated by a comma.
                combox.InitControl(InitParams);
            }
        }

        /// <summary>
        /// 查询窗体初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void BackQueryInitialized(object sender, ExternalMethodCallArgs args)
        {

            Form fm = sender as Form;
            // The call arguments are kept on the form's Tag, and BackQuery is attached to run when
            // the query form closes.
            fm.Tag = args;
            fm.FormClosed += new FormClosedEventHandler(this.BackQuery);

        }

        /// <summary>
        /// 回单日期控制,改成查询条件只在单号发生变化时修改,这个修改已经无效
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void BackQuery(object sender, FormClosedEventArgs e)
        {

        }
        /// <summary>
        /// 修改查询条件汇款通知单号中间用","分隔，请求格式转化为汇款通知单sql语句中的条件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeSearchText(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                frmQuery QueryForm = sender as frmQuery;
                // The query form's InitForm.MainForm is expected to be the list form, and its
                // WhereAs XML is read and written back. An empty WhereAs leaves it untouched.
                frmList ListForm = QueryForm.InitForm.MainForm as frmList;
                string strWhereAS = ListForm.WhereAs;
                if (strWhereAS == "")
                {
                    return;
                }
                // {0} appears twice and is filled with the same quoted id list both times. The
                // fragment starts with "= fchrBackNotes" and selects retail vouchers whose detail
                // lines refer to the listed back-note ids, with an OR branch for vouchers whose
                // fchrBackNotes is null.
                string BackNotesSql = @"= fchrBackNotes AND fchrRetailVouchID IN (SELECT a.fchrRetailVouchID FROM [RetailVouchDetail] a RIGHT JOIN (SELECT * FROM BackNotes WHERE fchrBackID IN ({0})) b ON a.fchrBackID = b.fchrBackID GROUP BY a.fchrRetailVouchID )
                                       OR (fchrBackNotes IS NULL AND fchrRetailVouchID IN (SELECT a.fchrRetailVouchID FROM [RetailVouchDetail] a RIGHT JOIN (SELECT * FROM BackNotes WHERE fchrBackID IN ({0})) b ON a.fchrBackID = b.fchrBackID GROUP BY a.fchrRetailVouchID ))";
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(strWhereAS);
                StringBuilder s = new StringBuilder();
                s.Append("<Where>");
                string BackNotesValue = "";
                XmlNodeList nodes = doc.SelectNodes("Where/Node");
                foreach (XmlNode node in nodes)
                {
                    switch (node.Attributes["Name"].Value)
                    {
                        case "fchrBackNotes":
                            // Only the fchrBackNotes node is rewritten. For the value "A,B",
                            // Changeid gives " 'A','B'", and that list fills both IN clauses.
                            BackNotesValue = string.Format(BackNotesSql, Changeid(node.Attributes["Value"].Value.Trim()));
                            node.Attributes["Value"].Value = BackNotesValue;
                            break;
                        default:
                            break;
                    }
                }
                // The changed XML is written back to the list form. Any parse or lookup failure is
                // logged and leaves WhereAs as it was.
                ListForm.WhereAs = doc.InnerXml;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }

        }

        /// <summary>
        /// 该方法用于重写出库单单据模板.xml文档           
        /// </summary>
        /// <param name="dom">标准的出库单单头单据模板</param>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForOutVouch(XmlDocument dom)
        {
            // A null template is returned unchanged. Otherwise the same instance is edited in
            // place and returned.
            if (dom == null)
            {
                return dom;
            }
            XmlNodeList nodeList = dom.SelectNodes("/Data/DetailControl/Control");

            for (int i = 0; i < nodeList.Count; i++)
            {
                // The match uses the first child's exact OuterXml, so it depends on the element
                // name, attribute quoting and spacing being serialized exactly as written.
                XmlElement name = (XmlElement)nodeList[i].FirstChild;
                /* 根据备注显示对应的模板 名称 */
                if (name.OuterXml == "<Name Value=\"入库通知单\" />")
                {
                    // The last child of the matched Control gets its inner XML replaced with a
                    // reference template chosen by BackSystem and store type.
                    XmlNode templateNode = nodeList[i].LastChild;
                    string BackSystem = SysPara.GetString("BackSystem");
                    // For U8SCM only owned stores get a replacement, and other stores keep the
                    // standard template. NC5X, DRP860 and DRP280 set one template for owned stores
                    // and another for the rest. Any other BackSystem value changes nothing.
                    if (BackSystem == "U8SCM")
                    {
                        if (SysPara.IsOwnedStore())//直营店
                        {
                            templateNode.InnerXml = "<Template Value=\"Ref_OutVouchForIn_U8直营店\"  Returntype=\"Name\"  />";
                        }
                    }
                    else if (BackSystem == "NC5X")
                    {
                        if (SysPara.IsOwnedStore())//直营店
                        {
                            templateNode.InnerXml = "<Template Value=\"Ref_OutVouchForIn_NC直营店\"  Returntype=\"Name\"  />";
                        }
                        else//加盟店
                        {
                            templateNode.InnerXml = "<Template Value=\"Ref_OutVouchForIn_NC加盟店\"  Returntype=\"Name\"  />";
                        }

                    }
                    else if (BackSystem == "DRP860"
                        || BackSystem == "DRP280")
                    {
                        if (SysPara.IsOwnedStore())//直营店
                        {
                            templateNode.InnerXml = "<Template Value=\"Ref_OutVouchForIn_分销直营店\"  Returntype=\"Name\"  />";
                        }
                        else//加盟店
                        {
                            templateNode.InnerXml = "<Template Value=\"Ref_OutVouchForIn_分销加盟店\"  Returntype=\"Name\"  />";
                        }

                    }

                }
            }
            return dom;
        }

        /// <summary>
        /// 修改查询条件是否可修改
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeftinCDXSStatusID(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                frmQuery QueryForm = sender as frmQuery;
                frmList ListForm = QueryForm.InitForm.MainForm as frmList;
                string strWhereAS = ListForm.WhereAs;
                if (strWhereAS == "")
                {
                    return;
                }
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(strWhereAS);
                StringBuilder s = new StringBuilder();
                s.Append("<Where>");
                XmlNodeList nodes = doc.SelectNodes("Where/Node");
                foreach (XmlNode node in nodes)
                {
                    switch (node.Attributes["Name"].Value)
                    {
                        case "修改状态":
                            ExComboBox comb = HandleEventHelper.FindControl("修改状态", QueryForm) as ExComboBox;
                            // The option index is shifted down by one. Only SelectedIndex 1 or 2
                            // (index 0 or 1) rewrites the node: SelectedIndex 2 sets Value "1" and
                            // renames the node to ftinCDXSStatusID. Any other selection leaves the
                            // node as it was.
                            int index = comb.SelectedIndex - 1;
                            if (index == 0 || index == 1)
                            {
                                node.Attributes["Value"].Value = index.ToString();
                                node.Attributes["Name"].Value = "ftinCDXSStatusID";
                            }
                            break;
                        default:
                            break;
                    }
                }
                // The changed conditions go back to the list form, and exceptions are only logged.
                ListForm.WhereAs = doc.InnerXml;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }



        /// <summary>
        /// 修改查询条件入库通知单号中间用","分隔，请求格式转化为入库通知单sql语句中的条件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangePositionText(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                frmQuery QueryForm = sender as frmQuery;
                frmList ListForm = QueryForm.InitForm.MainForm as frmList;
                string strWhereAS = ListForm.WhereAs;
                if (strWhereAS == "")
                {
                    return;
                }
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(strWhereAS);
                StringBuilder s = new StringBuilder();
                s.Append("<Where>");
                string RetailVouchValue = "";
                XmlNodeList nodes = doc.SelectNodes("Where/Node");
                foreach (XmlNode node in nodes)
                {
                    switch (node.Attributes["Name"].Value)
                    {
                        case "入库通知单":
                            // The entered notice numbers become a quoted list. For example,
                            // "N1,N2" becomes " 'N1','N2'", which is placed into the IN clause of
                            // the item query.
                            RetailVouchValue = string.Format(Changeid(node.Attributes["Value"].Value.Trim()));
                            string strSQL = string.Format(@"select distinct fchrItemID from viewOutVouchForAll inner join InOutVouchDetail   on viewOutVouchForAll.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID  where viewOutVouchForAll.fchrInOutVouchID in ({0}) ", RetailVouchValue);
                            DataTable dtTemp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                            string strIDList = string.Empty;
                            if (dtTemp != null && dtTemp.Rows.Count > 0)
                            {
                                foreach (DataRow row in dtTemp.Rows)
                                {
                                    // Each distinct item id is appended with a trailing comma, and
                                    // the last comma is cut off below before the list is quoted
                                    // again by Changeid.
                                    strIDList += row["fchrItemID"].ToString() + ",";
                                }
                            }
                            if (strIDList.Length > 0)
                            {
                                strIDList = strIDList.Substring(0, strIDList.Length-1);
                                RetailVouchValue = string.Format(Changeid(strIDList.Trim()));
                                node.Attributes["Value"].Value = RetailVouchValue;
                            }
                            else
                            {
                                // When the notices have no items, the value becomes the quoted
                                // empty Guid, so the node still holds a well-formed quoted value.
                                node.Attributes["Value"].Value = string.Format("'{0}'", Guid.Empty.ToString());
                            }
                            // The node is renamed to "商品id" whether items were found or not, so
                            // the notice condition becomes an item-id condition.
                            node.Attributes["Name"].Value = "商品id";
                            break;
                        case "商品类别id":
                            // A category id list is only quoted and is not looked up.
                            RetailVouchValue = string.Format(Changeid(node.Attributes["Value"].Value.Trim()));
                            node.Attributes["Value"].Value = RetailVouchValue;
                            break;
                        default:
                            break;
                    }
                }
                ListForm.WhereAs = doc.InnerXml;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 功能说明：中间用","分隔，请求格式转化为like '%AA%'
        /// </summary>
        /// <param name="chanstring"></param>
        /// <returns></returns>
        public string ChangeString(string chanstring)
        {
            string backstring = "";
            // Single quotes are doubled first. For "x,y" each part becomes " BackNotes like
            // '%part%' or ", and cutting at the last "or" drops the final connector, giving "
            // BackNotes like '%x%' or  BackNotes like '%y%' ".
            chanstring = chanstring.Replace("'", "''");
            if (chanstring.Contains(","))
            {
                string[] stttt = chanstring.Split(',');
                foreach (string i in stttt)
                {
                    backstring += " BackNotes like '%" + i + "%' or ";
                }
                backstring = backstring.Substring(0, backstring.LastIndexOf("or"));
            }
            else
            {
                backstring = " BackNotes like '%" + chanstring + "%'";
            }
            return backstring;
        }
        /// <summary>
        /// 功能说明：中间用","分隔，请求格式转化为=' AA '
        /// </summary>
        /// <param name="chanstring"></param>
        /// <returns></returns>
        public string Changeid(string chanstring)
        {
            string backstring = "";
            // Quotes are doubled and the whole text is wrapped in one pair of quotes. Each comma
            // then becomes "','". For example, "A,B" gives " 'A','B'", and "O'K" gives " 'O''K'".
            // Spaces next to commas are kept inside the quotes.
            chanstring = chanstring.Replace("'", "''");
            backstring = " '" + chanstring + "'";
            if (chanstring.Contains(","))
            {
                backstring = backstring.Replace(",", "','");
            }
            return backstring;
        }

        /// <summary>
        /// 修改金额列=数量*零售价 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SumMoneyColumn(object sender, ExternalMethodCallArgs args)
        {
            // The detail table must have the money, quote price and quantity columns. If any one
            // of them is missing, nothing is recalculated.
            DataTable dtDetail = args.HandleEvent.GetDetailTable();
            if (!dtDetail.Columns.Contains("flotMoney"))
            {
                return;
            }
            if (!dtDetail.Columns.Contains("flotquoteprice"))
            {
                return;
            }
            if (!dtDetail.Columns.Contains("flotquantity"))
            {
                return;
            }
            foreach (DataRow dr in dtDetail.Rows)
            {
                try
                {
                    // Deleted rows and rows that HandleEvent treats as empty are skipped. For
                    // example, a price of 12.5 and a quantity of 4 give 50, formatted with the
                    // system money format and stored as text.
                    if (dr.RowState != DataRowState.Deleted && !HandleEvent.IsEmptyRow(dr))
                    {
                        //重新计算金额
                        dr["flotMoney"] = (Tools.GetDblColumnValue(dr["flotquoteprice"]) * Tools.GetDblColumnValue(dr["flotquantity"])).ToString(SysPara.FormatMoney());
                    }
                }
                catch
                {
                }
            }
            // A failure on one row is ignored and the loop moves to the next row. The grid totals
            // are recalculated once after all rows have been processed.
            args.HandleEvent.CalGridTotal(dtDetail);
        }


        /// <summary>
        /// 根据业务类型，给销售类型赋值
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetBusinessType(object sender, ExternalMethodCallArgs args)
        {
            DataTable dtDetail = args.HandleEvent.GetDetailTable();
            // The business type reference is searched on the form that contains the detail grid,
            // and it may be absent.
            ExUltraGrid grid = args.HandleEvent.GetDataGrid();
            //如果存在业务类型入口，就自动带出销售类型
            RefControl fbusinesstypeRefControl = HandleEventHelper.FindControl("fchrBusinessTypeID", grid.FindForm()) as RefControl;//业务类型入口
            SetSaleType(dtDetail, fbusinesstypeRefControl);

        }

        /// <summary>
        /// 根据业务类型，给销售类型赋值
        /// </summary>
        /// <param name="mainTable"></param>
        /// <param name="refControl"></param>
        public void SetSaleType(DataTable mainTable, RefControl refControl)
        {
            if (!mainTable.Columns.Contains("fchrInOutVouchID"))
            {
                return;
            }
            if (mainTable.Rows.Count == 0)
            {
                return;
            }
            // Only the first row's fchrInOutVouchID is used. It has to parse as a Guid, and a
            // table without that column or without rows returns early.
            Guid fchrInOutVouchID = new Guid(mainTable.Rows[0]["fchrInOutVouchID"].ToString());
            // InOutVouch is left-joined to SaleType on the business type id, so the name can be
            // empty when no sale type matches.
            string strSQL = string.Format("select fchrBusinessTypeID,fchrSaleTypeName from InOutVouch left join SaleType on fchrBusinessTypeID=fchrSaleTypeID where fchrInOutVouchID='{0}'", fchrInOutVouchID);
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }
            // ControlValue and RefID both get the business type id, while RefName gets the sale
            // type name. If no voucher row is found, the control is left unchanged.
            refControl.ControlValue = dt.Rows[0]["fchrBusinessTypeID"].ToString();
            refControl.RefID = dt.Rows[0]["fchrBusinessTypeID"].ToString();
            refControl.RefName = dt.Rows[0]["fchrSaleTypeName"].ToString();
        }

    }
}
