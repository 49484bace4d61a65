/*
 * Item detail forms opened from a document's grid are set up here, and a set of bool checks is
 * exposed for the form's configured actions. ItemDetailInitialized_Activated moves the stored GUID
 * from the fchrGUID control into its Tag and locks quantity for saved free items. It then reads
 * the parent grid's current DTDetail row and copies quantity into the detail form, with branches
 * chosen by the parent form's caption text. The activation handlers write "1" into ChangeID for
 * saved free items, and NotUpdateFree reads that value later, so activation has to run before that
 * check. The other methods split the barcode control's text on commas, compare dates, or inspect
 * the current grid row to decide their result.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// 商品档案明细画面加载时
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ItemDetailInitialized_Activated(object sender, EventArgs e)
        {
            //商品档案；
            Form detailFrm = sender as Form;
            // Each FindControl result is cast with as and then used directly, so the detail form
            // must contain fchrGUID, fbitFree and, for saved free items, flotQuantity and
            // ChangeID.
            IValueControl valueControl = HandleEventHelper.FindControl("fchrGUID", detailFrm) as IValueControl;
            // The displayed GUID is blanked and the original is kept in the control's Tag, so
            // later code can still reach the stored GUID while the control itself shows empty.
            string bakGUID = valueControl.ControlValue;
            valueControl.ControlValue = "";
            //备份数据库存的GUID
            (valueControl as Control).Tag = bakGUID;
            //判断是否是自由项，自由项的数量默认是零，供销选择多行数据时数量可以编辑。
            valueControl = HandleEventHelper.FindControl("fbitFree", detailFrm) as IValueControl;
            bool free = Tools.GetBoolColumnValue(valueControl.ControlValue);
            RefControl barCode = HandleEventHelper.FindControl("条码", detailFrm) as RefControl;
            // Only free items that already have a stored GUID get here; a new free item has an
            // empty GUID and keeps an editable quantity.
            if (free && !bakGUID.Equals(""))
            {
                //数量由编辑设置为1   为了回避审核
                ExNumbericText exNumbericText = HandleEventHelper.FindControl("flotQuantity", detailFrm) as ExNumbericText;
                // ChangeID "1" is the mark NotUpdateFree checks before it looks at lbFirstSelect.
                valueControl = HandleEventHelper.FindControl("ChangeID", detailFrm) as IValueControl;
                valueControl.ControlValue = "1";
                // Quantity is forced to 0 and locked, matching the rule that a free item's
                // quantity defaults to zero.
                exNumbericText.ControlValue = "0";
                exNumbericText.Lock = true;
            }

            //单据包含的多行中选中一行->弹出单格商品自由项录入框->新弹出的框中数量代码默认选择高亮
            Label lbLabel = detailFrm.Controls["lbFirstSelect"] as System.Windows.Forms.Label;
            // lbFirstSelect is looked up only among the form's direct child controls; when it is
            // absent and a barcode is present, quantity is unlocked and its text selected so the
            // first keystroke replaces it.
            if (lbLabel == null && !string.IsNullOrEmpty(barCode.ControlValue))
            {
                ExNumbericText target = HandleEventHelper.FindControl("flotQuantity", detailFrm) as ExNumbericText;
                if (target != null)
                {
                    target.TextBox.Enabled = true;
                    target.Lock = false;
                    target.TextBox.SelectAll();
                }
            }
            
            //------------------------------------------以下为将商品档案信息，放到相应的单据的dataset中去
            frmDetail detailForm = sender as frmDetail;
            if (detailForm == null)
            {
                return ;
            }
            ExUltraGrid grid = HandleEventHelper.FindControl("fdgvShow", detailForm.MyParent) as ExUltraGrid;
            //业务单据的grid控件
            if (grid == null)
            {
                return ;
            }
            // Each guard below returns silently, so documents without a DTDetail table, without
            // rows, or without a flotUseQuantity column skip the quantity copy altogether.
            DataSet ds = grid.DataSource as DataSet;
            if (ds == null || ds.Tables.Count == 0)
            {
                return;
            }
            DataTable dt = ds.Tables["DTDetail"];
            if (dt == null || dt.Rows.Count == 0) { return ; }
            if (!dt.Columns.Contains("flotUseQuantity"))
            {
                return ; //如果没有 则退出
            }
            if (grid.CurrentRowIndex < 0)
            {
                return ;
            }
            // GetCurrentTableRowIndex maps the grid's current row index to a row of DTDetail; the
            // same call is repeated below for the fallback.
            DataRow currentRow = dt.Rows[GetCurrentTableRowIndex(dt,grid.CurrentRowIndex)];
            //进入主数据集中的currentrow中去
            if (currentRow == null || 
                currentRow["fchrItemID"] == DBNull.Value || 
                currentRow["fchrItemID"].ToString().Length == 0 )
            {
                //说明当前行还没有保存商品 则往前推行
                if ((GetCurrentTableRowIndex(dt,grid.CurrentRowIndex) >= 1))
                {
                    currentRow = dt.Rows[GetCurrentTableRowIndex(dt, grid.CurrentRowIndex) - 1];
                }
                else
                {
                    currentRow = null;
                }
               
            }


            //供销单格商品
            if ((sender as frmDetail).MyParent.Text.Contains("要货申请单"))
            {
                IValueControl itemID = HandleEventHelper.FindControl("存货id",detailForm) as IValueControl;
                
                //数量
                if (null != currentRow && itemID.ControlValue != "" &&
                currentRow.RowState != DataRowState.Deleted &&
                currentRow.RowState != DataRowState.Detached)
                {
                    // SetRowUseQuantity runs before flotUseQuantity is read from the row, so the
                    // values copied below come after it.
                    SetRowUseQuantity(currentRow);

                    IValueControl flotUnitUseQuantity = HandleEventHelper.FindControl("flotUnitUseQuantity", detailForm) as IValueControl;
                    // The unit quantity control is filled only when empty, so a value already
                    // typed in the form is kept.
                    if (null != flotUnitUseQuantity && flotUnitUseQuantity.ControlValue == "")
                    {
                        flotUnitUseQuantity.ControlValue = currentRow["flotUseQuantity"].ToString();                        
                    }

                    // ： 计量单位和请货单位不相同的时，录入要货数量，根据录入的要货数量和换算
                    if (Tools.GetStringColumnValue(currentRow["fchrUnitID"]) != Tools.GetStringColumnValue(currentRow["fchrRMUnitID"]) && Tools.GetDblColumnValue(currentRow["flotRate"]) != 0)
                    {
                        // The unit quantity is seeded from flotUseQuantity only when it is empty,
                        // so a later activation multiplies the same unit quantity again and gets
                        // 24 once more, not a compounded value.
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["flotUnitUseQuantity"])))
                        {
                            currentRow["flotUnitUseQuantity"] = currentRow["flotUseQuantity"];
                        }
                        currentRow["flotUseQuantity"] = Tools.GetDblColumnValue(currentRow["flotUnitUseQuantity"]) * Tools.GetDblColumnValue(currentRow["flotRate"]);
                    }

                    ///end 转换算法

                    IValueControl itemControl = HandleEventHelper.FindControl("flotUseQuantity", detailForm) as IValueControl;
                    if (null != itemControl)
                    {
                        // The converted row value is pushed back to the detail form's
                        // flotUseQuantity control when that control exists.
                        itemControl.ControlValue = currentRow["flotUseQuantity"].ToString();
                    }
                }
            }

            //店存入库单
            if ((sender as frmDetail).MyParent.Text.Contains("店存入库单") || (sender as frmDetail).MyParent.Text.Contains("店存入庫單"))
            {
                //店存调拨录入条码时,进来不触发searchitem，需要在这里设置数量和单位等信息;
                if (!SysPara.GetBoolean("DiffMoveStockIn") || (SysPara.GetString("BackSystem") != "DRP280" && SysPara.GetString("BackSystem") != "DRP860"))  
                {
                    ExNumbericText _receiveQTY = HandleEventHelper.FindControl("flotQuantity", (Form)sender) as ExNumbericText;
                    // CanModify_StockIn alone decides whether received quantity can be typed on a
                    // stock-in detail.
                    if (SysPara.GetBoolean("CanModify_StockIn"))
                    {
                        _receiveQTY.TextBox.ReadOnly = false;
                    }
                    else
                    {
                        _receiveQTY.TextBox.ReadOnly = true;
                    }
                }
            }
            // Both the simplified and the traditional caption are matched; CanModify_StockOut
            // decides whether quantity is editable on a stock-out detail.
            if ((sender as frmDetail).MyParent.Text.Contains("店存出库单") || (sender as frmDetail).MyParent.Text.Contains("店存出庫單"))
            {
                ExNumbericText _receiveQTY = HandleEventHelper.FindControl("flotQuantity", (Form)sender) as ExNumbericText;
                if (SysPara.GetBoolean("CanModify_StockOut"))
                {
                    _receiveQTY.TextBox.ReadOnly = false;
                }
                else
                {
                    _receiveQTY.TextBox.ReadOnly = true;
                }
            }

            //DRP219:需要判断当前出库单是否需要请货产生的(即：是否存在请货单号、请货ID。)，若是则对于业务类型的下拉控件不可用，动态生成的则可用
            if ((sender as frmDetail).MyParent.Text.Contains("店存出库单") || (sender as frmDetail).MyParent.Text.Contains("店存出庫單"))
            {
                // The same fbitConsult name is looked up on the detail form and on the parent
                // header, and the header value is copied into the detail.
                ExTextBox _bitConsult = HandleEventHelper.FindControl("fbitConsult", (Form)sender) as ExTextBox;
                ExTextBox _bitConsultHead = HandleEventHelper.FindControl("fbitConsult", (sender as frmDetail).MyParent) as ExTextBox;
                //请货类型的
                if (_bitConsult != null && _bitConsultHead != null)
                {
                    _bitConsult.ControlValue = _bitConsultHead.ControlValue;
                    //根据明细的请货标志设置业务类型不可用
                    if (_bitConsultHead.ControlValue == "1")
                    {
                        // When the header marks the document as request-generated ("1"), the
                        // business type reference is disabled; EnableControl takes the string
                        // "false", not a bool.
                        RefControl refControl = HandleEventHelper.FindControl("fchrBusinessTypeID", (Form)sender) as RefControl;
                        if (refControl != null)
                        {
                            //禁用请货通知单类型的单据的业务类型控件
                            refControl.EnableControl = "false";
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 处理单格商品选择代码本
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ItemDetailInitializedActivated(object sender, ExternalMethodCallArgs args)
        {
            // The form is found from the sending control, so this handler works when it is raised
            // by any control placed on the detail form.
            Form frmDetail = ((Control)sender).FindForm();
            IValueControl valueControl = HandleEventHelper.FindControl("fchrGUID", frmDetail) as IValueControl;
            string bakGUID = valueControl.ControlValue;
            valueControl.ControlValue = "";

            //备份数据库存的GUID
            (valueControl as Control).Tag = bakGUID;


            //判断是否是自由项，自由项的数量默认是零，供销选择代码本多行数据时数量可以编辑。
            valueControl = HandleEventHelper.FindControl("fbitFree", frmDetail) as IValueControl;
            bool free = Tools.GetBoolColumnValue(valueControl.ControlValue);
            RefControl barCode = HandleEventHelper.FindControl("条码", frmDetail) as RefControl;
            // The same saved-free-item rule as in ItemDetailInitialized_Activated applies, but
            // here the locked quantity box also takes focus.
            if (free && !bakGUID.Equals(""))
            {
                //数量由编辑设置为1
                ExNumbericText exNumbericText = HandleEventHelper.FindControl("flotQuantity", frmDetail) as ExNumbericText;
                valueControl = HandleEventHelper.FindControl("ChangeID", frmDetail) as IValueControl;
                valueControl.ControlValue = "1";
                exNumbericText.ControlValue = "0";
                exNumbericText.Lock = true;
                exNumbericText.TextBox.Focus();
            }
            return;
        }

        /// <summary>
        /// 是否一条数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public bool IsSingleSelectValue(object sender, ExternalMethodCallArgs args)
        {
            bool result = true;
            Control control = sender as Control;
            Form frmDetail = control.FindForm();
            RefControl barCode = HandleEventHelper.FindControl("条码", frmDetail) as RefControl;
            try
            {
                // The barcode text box is re-enabled as a side effect before its value is read.
                barCode.TextBox.Enabled = true;
                string itemCodes = barCode.ControlValue;
                // Multiple codes are comma separated: "A,B" splits into 2 parts and returns false,
                // while "A" or an empty value gives 1 part and returns true.
                if (itemCodes.Split(",".ToCharArray()).Length > 1)
                {
                    result = false;
                }
            }
            catch
            {
                // Any failure, such as a missing barcode control, counts as a single selection.
                result = true;
            }
            return result;
        }

        /// <summary>
        /// 是否不更新自由项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool NotUpdateFree(object sender, ExternalMethodCallArgs args)
        {
            bool bResult = false;
            Control control = sender as Control;
            Form frmDetail = control.FindForm();
            IValueControl valueControl = null;
            valueControl = HandleEventHelper.FindControl("ChangeID", frmDetail) as IValueControl;
            string changeID = valueControl.ControlValue;
            valueControl = HandleEventHelper.FindControl("fbitFree", frmDetail) as IValueControl;
            bool free = Tools.GetBoolColumnValue(valueControl.ControlValue);
            // Returns true unless the item is free and ChangeID is "1", the mark set for saved
            // free items during activation.
            if (!free || !changeID.Equals("1"))
            {
                return true;
            }
            // Without lbFirstSelect the item is also left un-updated; with it, the label's text
            // converted to bool is the result.
            if (frmDetail.Controls["lbFirstSelect"] == null)
            {
                return true;
            }
            Label lbFirstSelect = frmDetail.Controls["lbFirstSelect"] as Label;
            bResult = Tools.GetBoolColumnValue(lbFirstSelect.Text);
            return bResult;
        }

        /// <summary>
        /// 是否多选择一个代码返回真值
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public bool IsMultiSelectValue(object sender, ExternalMethodCallArgs args)
        {
            bool result = false;
            try
            {
                Control control = sender as Control;
                Form frmDetail = control.FindForm();
                IValueControl valueControl = HandleEventHelper.FindControl("条码", frmDetail) as IValueControl;
                string itemCodes = valueControl.ControlValue;
                // This is the inverse of IsSingleSelectValue for the same text, except that a
                // failure here returns false.
                if (itemCodes.Split(",".ToCharArray()).Length > 1)
                {
                    result = true;
                }
            }
            catch
            {
                result = false;
            }
            return result;
        }
        /// <summary>
        /// 需求日期的校验
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool RequireDateCompare(object sender, ExternalMethodCallArgs args)
        {
            bool ret = false;
            bool result = false;
            Control control = sender as Control;
            // The cast to frmDetail is required because the document date is read from MyParent.
            frmDetail frmDetail = control.FindForm() as frmDetail;
            Form parent = frmDetail.MyParent;
            IValueControl valueControl;
            string itemCodes = "";
            try
            {
                valueControl = HandleEventHelper.FindControl("条码", frmDetail) as IValueControl;
                itemCodes = valueControl.ControlValue;
                // The date check runs only when the barcode holds more than one comma-separated
                // code.
                if (itemCodes.Split(",".ToCharArray()).Length > 1)
                {
                    result = true;
                }
            }
            catch
            {
                result = false;
            }
            if (result)
            {
                valueControl = HandleEventHelper.FindControl("fdtmRequireDate", frmDetail) as IValueControl;
                DateTime requireDate = Tools.GetDateTime(valueControl.ControlValue);
                valueControl = HandleEventHelper.FindControl("fdtmDate", parent) as IValueControl;
                DateTime date = Tools.GetDateTime(valueControl.ControlValue);
                // A CompareTo result of -1 is treated as the require date falling before the
                // parent document's fdtmDate.
                if (requireDate.CompareTo(date).Equals(-1))
                {
                    RefControl refControl = HandleEventHelper.FindControl("条码", frmDetail) as RefControl;
                    // On a too-early date the barcode text, RefID and RefName are cleared and the
                    // box is refocused, and true is returned.
                    refControl.TextBox.Text = "";
                    refControl.RefID = "";
                    refControl.RefName = "";
                    refControl.TextBox.Focus();
                    refControl.TextBox.SelectAll();
                    refControl.TextBox.Select();
                    ret = true;
                }
            }
            return ret;
        }

        public bool CheckIsAddRow(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                HandleEvent handleEventHelper = args.HandleEvent;
                var frmDetail = handleEventHelper.InitFormClass;
                var ConfigNode = args.ConfigNode;
                ExUltraGrid dataGrid = handleEventHelper.GetDataGrid();
                DataSet Ds = dataGrid.DataSource as System.Data.DataSet;
                // Only Tables[0] is checked for rows here, and the same warning is shown for every
                // rejected case.
                if (Ds == null || Ds.Tables.Count <= 0 || Ds.Tables[0].Rows.Count == 0)//防止从数据中载入数据时没有明细的数据
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0069);
                    return false;
                }
                //判断明细表里面有没有数据记录

                System.Data.DataTable tempDT = Ds.Tables["DTDetail"];//防止列名更换
                // The warning fires only when both columns are missing; when just one exists, the
                // lookup below throws and the catch shows RES_STR_INFO_0071 with the exception
                // text.
                if (!tempDT.Columns.Contains("fchrcode") && !tempDT.Columns.Contains("fbitConsult"))//收银员在前台可以更改到明细画面的控件的标签，那就没法做此功能啦……
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0069);

                    return false;
                }
                else if (tempDT.Rows.Count < 1)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0069);
                    return false;
                }
                // Here the grid's current row index is used directly as the DTDetail row index.
                int currentrow = dataGrid.CurrentRowIndex;
                string itemcode = tempDT.Rows[currentrow]["fchrcode"].ToString();
                string isConsult = tempDT.Rows[currentrow]["fbitConsult"].ToString();
                // Only request-type rows ("1") are restricted; every other row falls through to
                // return true.
                if (isConsult == "1")
                {
                    //如果有商品名称且还有后续行，则不能进入
                    if (SysPara.IsPosManage() == false)
                    {
                        if (itemcode != "")
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0070);
                            return false;
                        }
                        else
                        {
                            return true;//直接让他修改，有空行能修改的机会
                        }
                    }
                    else
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0071 + ex.ToString());
                return false;
            }
            return true;
        }
    }
}
