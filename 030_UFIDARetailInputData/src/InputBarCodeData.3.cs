/*
 * Sets up the item-detail form opened from bar-code entry. ItemDetailInitialized runs first: it
 * subscribes the form's Activated, FormClosing and Shown handlers and hides the call arguments in
 * a zero-width label. When the form's config node enables it, it also opens a digital scale whose
 * readings fill the quantity box. ItemDetailInitialized_Shown then builds a fixed day-history grid
 * and hooks the parent grid's CurrentCellChanged. Depending on the form caption, it either
 * rewrites the quantity box or focuses the bar-code reference and defaults the required date from
 * the parent's detail rows.
 */
using System;
using System.Data;
using System.Xml;
using System.Xml.XPath;
using System.Windows.Forms;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Components;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;



namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Provides event handlers for input bar code data.
    /// </summary>
    public partial class InputBarCodeData
    {

        #region 商品详细

        /// <summary>
        /// Item detail initialized.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="args">Arguments.</param>
        public void ItemDetailInitialized(object sender, ExternalMethodCallArgs args)
        {
            // The sender must be a Form, because every following step dereferences it.
            Form form = sender as Form;

            //如果要弹出单行录入的功能，每次详细都需要弹出框的功能
            form.Activated += new EventHandler(ItemDetailInitialized_Activated);
            form.FormClosing += new FormClosingEventHandler(ItemDetailInitialized_FormClosing);

            form.Shown += new EventHandler(ItemDetailInitialized_Shown);

            // A zero-width label named "args" keeps the call arguments in its Tag, so later
            // handlers that only receive the form can find them by control name.
            Label argsLabel = new Label();
            argsLabel.Name = "args";
            argsLabel.Tag = args;
            argsLabel.Width = 0;
            form.Controls.Add(argsLabel);

            XmlNode configNode = args.ConfigNode;
            string className = form.GetType().Name;
            // The XPath is built from the runtime type name of the form; for a form of type
            // frmDetail it is /Data/Events/frmDetail/FormInitialized.
            string xPath = string.Format("/Data/Events/{0}/FormInitialized", className);

            XmlNode node = configNode.SelectSingleNode(xPath);  //获取当前form的各权限设置
            //电子秤处理
            if (node != null && node.Attributes["OpenDigitalScale"] != null)
            {
                // This branch runs only when the node carries an OpenDigitalScale attribute, and
                // the form must then be a frmDetail for the field writes below.
                frmDetail frmDetailForm = form as frmDetail;

                // The attribute text becomes a bool through Tools.GetBoolColumnValue; when it is
                // false the scale is not opened and no reading handler is added.
                frmDetailForm.openDigitalScale = Tools.GetBoolColumnValue(node.Attributes["OpenDigitalScale"].Value);
                if (frmDetailForm.openDigitalScale)//打开电子秤
                {
                    // The scale comes from the factory and is opened at once, and the form keeps
                    // the instance in its digitalScale field.
                    frmDetailForm.digitalScale = DigitalScaleFactory.GetInstanceByType();
                    frmDetailForm.digitalScale.Open();
                    // This handler runs for each reading the form raises. It copies the net weight
                    // into the quantity box only when an item is chosen and its sale type allows
                    // it.
                    frmDetailForm.DigitalScaleDataChangeHandler += new frmDetail.DigitalScaleDataChangeDelegate((object sender1, DigitalScaleEventArgs e) =>
                    {
                        IValueControl txtQty = HandleEventHelper.FindControl("flotQuantity", frmDetailForm) as IValueControl;
                        IValueControl txtInventory = HandleEventHelper.FindControl("存货id", frmDetailForm) as IValueControl;
                        // Without a selected item there is nothing to weigh, so the reading is
                        // ignored.
                        if (txtInventory.ControlValue == "")
                        {
                            return;
                        }

                        SqlConnection conn = new SqlConnection();
                        // The connection string comes from the SysConn system parameter.
                        conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                        string sql = "Select fintSaleType FROM ITEM WHERE fchrItemID=@ItemID ";
                        // A parameterised query fetches the item's fintSaleType by its id; a null
                        // result means no ITEM row matched.
                        object obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, sql, new SqlParameter("@ItemID", txtInventory.ControlValue));
                        if (obj != null)
                        {

                            //注意：如果通过js来实现秤的代码，禁止带入，因为打开秤的时候已经带入，会生成两行
                            //如果通过c#程序实现的，需要大家输入数量，直接带入即可。
                            int SaleType = Convert.ToInt32(obj);
                            // Items with sale type 1 are counted by package, so a weight reading
                            // must not overwrite their quantity.
                            if (SaleType == 1)  //按包计算
                            {
                                return;
                            }

                            // The net weight is converted to double (0 if it cannot be converted),
                            // formatted with the system quantity format and parsed back, which
                            // rounds it. For example, with a format of "0.00", 1.236 becomes 1.24.
                            Double dblQuantity = Tools.GetDblColumnValue(Tools.ConvertToDouble(e.Net, 0).ToString(SysPara.FormatQuantity()));

                            // A zero or negative reading, such as an empty pan, leaves the current
                            // quantity unchanged.
                            if (dblQuantity > 0)
                            {
                                txtQty.ControlValue = dblQuantity.ToString();
                            }
                        }
                        else
                        {
                            // When no ITEM row matches the id, the quantity is reset to "0.00".
                            txtQty.ControlValue = "0.00";
                        }

                        return;
                    });
                }
            }
        }
        /// <summary>
        /// 商品详细form shown
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ItemDetailInitialized_Shown(object sender, EventArgs e)
        {
            //显示了会员日信息
            frmDetail form = sender as frmDetail;

            //如果是打开的会员分配日，那么让分配日可以编辑
            IValueControl txtDayID = HandleEventHelper.FindControl("fchrVipMinusRecordsID", form.MyParent) as IValueControl;
            // The parent's fchrVipMinusRecordsID value is copied into a hidden label named
            // VipMinusRecordsID on this form, so code that only sees this form can read it.
            if (txtDayID != null)
            {
                ExLabel mylabel = new ExLabel();
                mylabel.Name = "VipMinusRecordsID";
                mylabel.ControlValue = txtDayID.ControlValue;
                mylabel.Width = 0;
                form.Controls.Add(mylabel);
            }

            // The day grid is optional. When present, it gets a string table with a label column
            // "天" and six columns from 前6 down to 前1.
            ExUltraGrid gridDay = HandleEventHelper.FindControl("dataGridDay", form) as ExUltraGrid; 
            if (gridDay != null)
            {
                DataTable table = new DataTable();
                DataColumn myDataColumn;
                // Create new DataColumn, set DataType, ColumnName and Add to DataTable.   
                myDataColumn = new DataColumn();
                // Every column is a string. The grid column is added to band 0 only if it does not
                // already exist, so showing again cannot duplicate it; "天" is centred.
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "天";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 100;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("天"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("天");
                }
                UltraGridColumn myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["天"];
                myDataGridColumn.Width = 100;
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Center;
                myDataGridColumn.CellActivation = Activation.Disabled;

                myDataColumn = new DataColumn();
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "前6";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 50;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("前6"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("前6");
                }
                myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["前6"];
                myDataGridColumn.Width = 100;
                // The six day columns are right-aligned, 100 wide and disabled, so the user cannot
                // edit these cells.
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right;
                myDataGridColumn.CellActivation = Activation.Disabled;
	           
                myDataColumn = new DataColumn();
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "前5";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 100;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("前5"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("前5");
                }
                myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["前5"];
                myDataGridColumn.Width = 100;
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right;
                myDataGridColumn.CellActivation = Activation.Disabled;

                myDataColumn = new DataColumn();
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "前4";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 100;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("前4"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("前4");
                }
                myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["前4"];
                myDataGridColumn.Width = 100;
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right;
                myDataGridColumn.CellActivation = Activation.Disabled;

                myDataColumn = new DataColumn();
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "前3";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 100;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("前3"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("前3");
                }
                myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["前3"];
                myDataGridColumn.Width = 100;
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right;
                myDataGridColumn.CellActivation = Activation.Disabled;

                myDataColumn = new DataColumn();
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "前2";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 100;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("前2"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("前2");
                }
                myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["前2"];
                myDataGridColumn.Width = 100;
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right;
                myDataGridColumn.CellActivation = Activation.Disabled;

                myDataColumn = new DataColumn();
                myDataColumn.DataType = System.Type.GetType("System.String");
                myDataColumn.ColumnName = "前1";
                myDataColumn.AutoIncrement = false;
                myDataColumn.Unique = false;
                myDataColumn.MaxLength = 100;
                table.Columns.Add(myDataColumn);

                if (!gridDay.DisplayLayout.Bands[0].Columns.Exists("前1"))
                {
                    gridDay.DisplayLayout.Bands[0].Columns.Add("前1");
                }
                myDataGridColumn = gridDay.DisplayLayout.Bands[0].Columns["前1"];
                myDataGridColumn.Width = 100;
                myDataGridColumn.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right;
                myDataGridColumn.CellActivation = Activation.Disabled;

                // Five rows are added with only the label column filled and every day cell left
                // empty. The 要货数 and 销售数 pair appears twice, with the 周 row between the two pairs.
                DataRow _newRow = table.NewRow();
                _newRow["天"] = "要货数";
                _newRow["前6"] = "";
                _newRow["前5"] = "";
                _newRow["前4"] = "";
                _newRow["前3"] = "";
                _newRow["前2"] = "";
                _newRow["前1"] = "";

                // Add the row to the Datatable.
                table.Rows.Add(_newRow);

                _newRow = table.NewRow();
                _newRow["天"] = "销售数";
                _newRow["前6"] = "";
                _newRow["前5"] = "";
                _newRow["前4"] = "";
                _newRow["前3"] = "";
                _newRow["前2"] = "";
                _newRow["前1"] = "";

                // Add the row to the Datatable.
                table.Rows.Add(_newRow);

                _newRow = table.NewRow();
                _newRow["天"] = "周";
                _newRow["前6"] = "";
                _newRow["前5"] = "";
                _newRow["前4"] = "";
                _newRow["前3"] = "";
                _newRow["前2"] = "";
                _newRow["前1"] = "";

                // Add the row to the Datatable.
                table.Rows.Add(_newRow);

                _newRow = table.NewRow();
                _newRow["天"] = "要货数";
                _newRow["前6"] = "";
                _newRow["前5"] = "";
                _newRow["前4"] = "";
                _newRow["前3"] = "";
                _newRow["前2"] = "";
                _newRow["前1"] = "";

                // Add the row to the Datatable.
                table.Rows.Add(_newRow);

                _newRow = table.NewRow();
                _newRow["天"] = "销售数";
                _newRow["前6"] = "";
                _newRow["前5"] = "";
                _newRow["前4"] = "";
                _newRow["前3"] = "";
                _newRow["前2"] = "";
                _newRow["前1"] = "";

                // Add the row to the Datatable.
                table.Rows.Add(_newRow);
                // Binding the new table replaces whatever data source the grid had before.
                gridDay.DataSource = table;

                // InitQuantity runs only when the item code label already holds a value. With an
                // empty code, the day cells stay blank. The label itself must exist.
                ExLabel InventoryId = HandleEventHelper.FindControl("存货编码", form) as ExLabel;
                if (InventoryId.ControlValue != string.Empty)
                {
                    InitQuantity(sender,null);
                }
            }


            // The parent form must contain the NAME382 grid. Its CurrentCellChanged is routed to
            // objGrid_CurrentCellChanged, and the same grid later supplies the detail rows.
            ExUltraGrid txtGrid = HandleEventHelper.FindControl("NAME382", form.MyParent) as ExUltraGrid;
            txtGrid.CurrentCellChanged += objGrid_CurrentCellChanged;

            // The caption picks the mode. Any caption other than RES_STR_INFO_0170 takes the
            // quantity branch and returns. The matching caption focuses the bar code and goes on
            // to default the required date.
            if (!((Control)form).Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                //通过脚本写入初始信息，因为CS实现的话，效率会很低
                //添加一行，将数量设置为1
                ExNumbericText txtquantity = HandleEventHelper.FindControl("flotQuantity", form) as ExNumbericText;
                if (txtquantity != null)
                {
                    // The quantity is written twice: first one higher, then back to the original
                    // value in the system format. For example, 2 becomes 3 and then "2.00" with a
                    // two-decimal format.
                    double quantity = Tools.GetDblColumnValue(txtquantity.ControlValue);
                    double q_quantity = quantity + 1;
                    txtquantity.ControlValue = q_quantity.ToString();
                    txtquantity.ControlValue = quantity.ToString(SysPara.FormatQuantity());

                    // HasChanged is cleared after these writes, so they do not count as user
                    // edits.
                    form.HasChanged = false;
                }
                return;
            }
            else
            {
                //取焦点给条码
                UFIDA.Retail.Components.RefControl refbarcode = HandleEventHelper.FindControl("条码", (System.Windows.Forms.Form)form) as UFIDA.Retail.Components.RefControl;
                // Only the reference control named 条码 gets focus, and only if it exists.
                if (refbarcode != null)
                    refbarcode.Focus();
            }
            /*原来商品要货单中，是给请求到货日期带入默认值的  现客户要求改为对应的行带入默认值，这里设置这个值*/
            var ss= HandleEventHelper.FindControl("fdtmRequireDate", form);
            // Without an fdtmRequireDate picker there is no date to default, so the method stops
            // here.
            if (ss == null)
                return;
            ExDatePicker mydate = ss as ExDatePicker;
            // The parent grid's DataSource is cast to a DataSet and must contain a DTDetail table.
            DataSet ds = (DataSet)txtGrid.DataSource;
            DataTable dti = ds.Tables["DTDetail"];

            // When there is at most one detail row, the date is copied from the parent's
            // fdtmTempRequireDate picker instead of from a row.
            if (dti.Rows.Count <= 1)//第一行是新建行，通常情况是0行，在添加的时候会自己加入一行，所以后面判断0行是没有用的
            {
                ExDatePicker datetemp =
                    (ExDatePicker)UFIDA.Retail.Components.HandleEventHelper.FindControl("fdtmTempRequireDate",
                        form.MyParent);
                mydate.ControlValue = datetemp.ControlValue;
            }
            else
            {
                //寻找最后一个不为空的请求到货日期，用于带入默认值
                if (!dti.Columns.Contains("fdtmRequireDate"))
                    return;
                // The HasEmptyRow result is used only when the second-to-last row is deleted,
                // where it chooses the row the backward scan starts from.
                bool isempty = HandleEvent.HasEmptyRow(dti);
                // Here the table has at least two rows, so index Count-2 is valid. If that row is
                // not deleted, it supplies the date; with 4 rows, index 2 is read.
                if (dti.Rows[dti.Rows.Count-2].RowState != DataRowState.Deleted)//大于3行的情况下  直接带入倒数第二行
                {//只要不是第一行，倒数第二行肯定是基础信息类行（）  倒数第一行也有可能是这个，也有可能是空行
                    mydate.ControlValue = Tools.GetStringColumnValue(
                        dti.Rows[dti.Rows.Count - 2]["fdtmRequireDate"]);//前面同时判断的是删除了还是有空行，但是实际上  //倒数第一行可能是空行，可能是待删除行，没有意义
                }
                else//如果是待删除行，那么找到前面第一个有值的请求到货日期  //也不确定是倒数第几行
                {
                    // The scan starts at the last row (Count-1), or at Count-2 when an empty row
                    // exists. It walks backwards to the first row that is not deleted.
                    int num = 1;
                    if (isempty)
                        num = 2;
                    // Deleted rows are skipped because their values cannot be read through the
                    // current version. If every row is deleted, the date stays unchanged.
                    for (int i =  dti.Rows.Count - num; i >= 0; i--)
                    {
                        //正常情况下，只需要判断一行，因为不可能连续删除行
                        if (dti.Rows[i].RowState != DataRowState.Deleted)
                        {
                            // The cell is converted to text by Tools.GetStringColumnValue before
                            // it is given to the picker, and the loop stops at the first row
                            // found.
                            mydate.ControlValue = Tools.GetStringColumnValue(
                                dti.Rows[i]["fdtmRequireDate"]);
                            break;

                        }
                    }
                }

            }
        }
        #endregion 
    }
}
