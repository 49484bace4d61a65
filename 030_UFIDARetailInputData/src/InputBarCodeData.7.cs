/*
 * Event handlers for a detail-entry form: each receives the triggering control and an
 * ExternalMethodCallArgs carrying the grid (InitFormClass.DGrid), the detail table and the config
 * node, and works on the form that hosts the sender. Several act only when that form's caption
 * equals RES_STR_INFO_0170, while the move-update pair acts only when it differs. The handlers
 * share state through controls. MoveDetailItem sets ChangeID to "1" and locks the quantity box,
 * UpdateData reads ChangeID, and SetHasChanged releases the lock. UpdateData sets the NAME381
 * button's Tag to true before clicking Ok in code; the move-update handlers skip their comparison
 * while it is true, and the IsNo checks reset it to false.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 用以支持单据录入界面事件处理的方法
    /// </summary>
    public partial class InputBarCodeData
    {
        /// <summary>
        /// 在要货单中条码作为商品自由项时,修改过商品自由项后条码数据不会发生变化，则不会进行数据保存操作，故在此加以控制
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetHasChanged(object sender, ExternalMethodCallArgs args)
        {
            // The sender must be a Control hosted on a form, because FindForm supplies the caption
            // check and the control lookups below.
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            //业务单据录入
            if (!form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
                return;
            //定义接口IEditForm的新实例
            IEditForm mainForm = (IEditForm)form;
            // Clears the dirty flag through IEditForm; the cast throws if the form does not
            // implement that interface.
            mainForm.HasChanged = false;
            //定义控件的新实例
            ExNumbericText quantityText = (ExNumbericText)HandleEventHelper.FindControl("flotQuantity", form);
            //解除输入控件的锁定，否则外面调用类的保存功能保存后，锁定的控件数量会误变为0
            quantityText.TextBox.Enabled = true;
            // Undoes the lock MoveDetailItem applies in free-item mode (quantity forced to "0" and
            // Lock set), so the quantity box can be edited again.
            quantityText.Lock = false;
        }

        //当选择了参照后移动明细
        public void MoveDetailItem(object sender, ExternalMethodCallArgs args)
        {
            // No null check is made: the sender has to be a Control on a form for FindForm and the
            // caption test to work.
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            //业务单据录入
            if (!form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
                return;
            //定义接口的新实例
            IValueControl col = (IValueControl)HandleEventHelper.FindControl("fchrGUID", form);
            // The GUID is read before it is cleared. The old value decides below whether free-item
            // mode starts, and it is parked in the control's Tag so it is kept without being
            // shown.
            string preGuidValue = col.ControlValue;
            //在用户选择自由项后需判断当用户修改选择的物料时,应将自由项guid值重置
            col.ControlValue = "";
            //将映射值保存在TAG属性中，使其不会对控件的显示产生影响
            ((Control)col).Tag = preGuidValue;
            //当使用自由项且当前修改值为真实物料时
            col = (IValueControl)HandleEventHelper.FindControl("fbitFree", form);
            // fbitFree is read through GetBoolColumnValue, so its string ControlValue is turned
            // into a bool before the test.
            bool isBitFree = Common.Tools.GetBoolColumnValue(col.ControlValue);
            // Both conditions are needed. If fbitFree is true and the previous GUID is non-empty,
            // ChangeID becomes "1" and quantity becomes 0 and locked. If the GUID was empty,
            // ChangeID and the quantity box keep their values.
            if (isBitFree && !preGuidValue.Equals(""))
            {
                //20080730为使WPF一致性，调整使用录入自由项时数量平台锁定
                //自由项状态修改为整单自由项状态ID=1
                col = (IValueControl)HandleEventHelper.FindControl("ChangeID", form);
                // UpdateData tests ChangeID for "1" together with fbitFree to choose the branch
                // that expands FreeItemXML into detail rows.
                col.ControlValue = "1";
                //需考虑当修改为录入自由项状态时，需要求锁定条码商品的数量为0且不可录入
                ExNumbericText quantityText = (ExNumbericText)HandleEventHelper.FindControl("flotQuantity", form);
                // The value is set before Lock so the box shows 0 when it becomes read-only.
                quantityText.ControlValue = "0";
                quantityText.Lock = true;
            }
            //表格
            DataSet temp = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
            // The last-row test below counts rows in this DTDetail table, not rows on the grid.
            DataTable dtblTemp = (DataTable)temp.Tables["DTDetail"];
            // This is the grid's current index, compared directly with the table's row count
            // below.
            int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
            // The barcode reference control is re-enabled only when the grid cursor is on the
            // table's last row. For example, with 5 rows this happens at index 4.
            if (curIndex == dtblTemp.Rows.Count - 1)
            {
                // The barcode control is looked up by its caption-style name and cast to
                // RefControl; another control type at that name makes the cast throw.
                RefControl txtBarCode = (RefControl)HandleEventHelper.FindControl("条码", form);
                txtBarCode.TextBox.Enabled = true;
                // EnableControl holds a string; ClearRefText reads it back through
                // GetBoolColumnValue.
                txtBarCode.EnableControl = "True";
            }
        }

        /// <summary>
        /// Moves focus to the control named by the config node; unlike most handlers here it
        /// searches SourceForm rather than the sender's form.
        /// </summary>
        public void GetFocus(object sender, ExternalMethodCallArgs args)
        {
            // XmlAttributeCollection's indexer returns null for a missing attribute, so the
            // FocusControl attribute must be present or Value throws.
            string focusControl = args.ConfigNode.Attributes["FocusControl"].Value;
            // The control is looked up on the handler's SourceForm; the caption test below uses
            // whatever form that control belongs to.
            Control ctrl = HandleEventHelper.FindControl(focusControl, args.HandleEvent.SourceForm);
            //业务单据录入
            if (ctrl.FindForm().Text == UFIDA_Retail_InputData.RES_STR_INFO_0170 && focusControl.ToLower().Equals("flotquantity"))
            {
                // Focus is requested only when the target is enabled and focusable, so a disabled
                // target is skipped without error.
                if (ctrl.Enabled && ctrl.CanFocus)
                {
                    ctrl.Focus();
                }
            }
            else
            {
                // Same guard for every other form or control name: focus is set only if the
                // control can take it.
                if (ctrl.Enabled && ctrl.CanFocus)
                {
                    ctrl.Focus();
                }
            }
        }
        /// <summary>
        /// 需求单增加数量修改平台
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void RequireBillMoveUpdateInfo(object sender, ExternalMethodCallArgs args)
        {
            // The comparison below runs only on forms whose caption differs from
            // RES_STR_INFO_0170.
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            //确认修改后的值
            //业务单据录入
            if (!form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                // A true Tag on the NAME381 button means UpdateData has just clicked Ok in code.
                // In that case no comparison or prompt happens here, and the flag is left for
                // IsNoRequireBillMoveUpdate to reset.
                Control btnOk = HandleEventHelper.FindControl("NAME381", form);
                if (btnOk != null)
                {
                    // The found control is cast with as, so it must be a CommandButton for the Tag
                    // test to run.
                    CommandButton cmdOk = btnOk as CommandButton;
                    if (cmdOk.Tag != null && Common.Tools.GetBoolColumnValue(cmdOk.Tag))
                    {
                        return;
                    }
                }
                // Set by any differing field (quantity, require date or memo) and read once at the
                // end to decide whether to prompt.
                bool isHasChanged = false;
                // The stored values ("fix") come from this detail table and the edited values
                // ("pre") from the form controls.
                DataTable dtblTemp = args.HandleEvent.GetDetailTable();
                ExNumbericText quantityText = (ExNumbericText)HandleEventHelper.FindControl("flotQuantity", form);
                int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                // All stored values below are read from the row returned by
                // GetCurrentTableRowIndex for the grid's current index.
                int curTableRowIndex = GetCurrentTableRowIndex(dtblTemp, curIndex);
                // The stored quantity and the typed quantity are both read as doubles and compared
                // for exact equality.
                double fixFlotQuantity = Common.Tools.GetDblColumnValue(dtblTemp.Rows[curTableRowIndex]["flotQuantity"]);
                double preFlotQuantity = Common.Tools.GetDblColumnValue(quantityText.ControlValue);
                if (fixFlotQuantity != preFlotQuantity)
                {
                    isHasChanged = true;
                }
                //当前日期日期做格式转换记性比较
                ExDatePicker reguireDateText = (ExDatePicker)HandleEventHelper.FindControl("fdtmRequireDate", form);
                // These stay empty if the conversion below fails, and an empty fixReguireDate is
                // what Yes would then write back.
                string fixReguireDate = "";
                string preReguireDate = "";
                // Both dates are reduced to yyyy-MM-dd, so a stored value with a time of day
                // equals a control value holding the same day. Any conversion failure, such as an
                // empty or unparseable date on either side, counts as a change.
                try
                {
                    DateTime fixReguireDateTime = Convert.ToDateTime(Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fdtmRequireDate"]));
                    fixReguireDate = fixReguireDateTime.ToString("yyyy-MM-dd");
                    preReguireDate = Convert.ToDateTime(Common.Tools.GetStringColumnValue(reguireDateText.ControlValue)).ToString("yyyy-MM-dd");
                    if (fixReguireDate != preReguireDate)
                    {
                        isHasChanged = true;
                    }
                }
                catch
                {
                    //如果指定范围内产生异常,则用户修改次日期修改过
                    isHasChanged = true;
                }
                //判断备注信息是否改变
                ExTextBox fchrMemoText = (ExTextBox)HandleEventHelper.FindControl("fchrMemo", form);
                // The memo is compared as text, so any difference, including whitespace, counts as
                // a change.
                string fixFchrMemo = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrMemo"]);
                string preFchrMemo = Common.Tools.GetStringColumnValue(fchrMemoText.ControlValue);
                if (fixFchrMemo != preFchrMemo)
                {
                    isHasChanged = true;
                }
                // The prompt appears only when something differs. Yes copies the stored values
                // back into the controls and drops the edits; No leaves the edits as typed.
                if (isHasChanged && RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0019) == DialogResult.Yes)
                {
                    fchrMemoText.ControlValue = fixFchrMemo;
                    reguireDateText.ControlValue = fixReguireDate;
                    // The restored quantity is formatted with SysPara.FormatQuantity() rather than
                    // written raw.
                    quantityText.ControlValue = fixFlotQuantity.ToString(SysPara.FormatQuantity());
                }
            }
        }

        /// <summary>
        /// 判断需求单条码枪单据移动是否需要刷新单据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool IsNoRequireBillMoveUpdate(object sender, ExternalMethodCallArgs args)
        {
            // Starts true and only ever turns false. Forms whose caption equals RES_STR_INFO_0170
            // get true without any comparison.
            bool isNoChanged = true;
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            //确认修改后的值
            //业务单据录入
            if (!form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                Control btnOk = HandleEventHelper.FindControl("NAME381", form);
                if (btnOk != null)
                {
                    CommandButton cmdOk = btnOk as CommandButton;
                    if (cmdOk.Tag != null && Common.Tools.GetBoolColumnValue(cmdOk.Tag))
                    {
                        // Consumes the flag UpdateData set before its Ok click: resetting it makes
                        // the next row move compare normally, and this move reports no change.
                        cmdOk.Tag = false;
                        return isNoChanged;
                    }
                }

                // Makes the same three-field comparison as RequireBillMoveUpdateInfo but returns
                // the result instead of prompting, so the two need to check the same fields.
                DataTable dtblTemp = args.HandleEvent.GetDetailTable();
                ExNumbericText quantityText = (ExNumbericText)HandleEventHelper.FindControl("flotQuantity", form);
                int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                int curTableRowIndex = GetCurrentTableRowIndex(dtblTemp, curIndex);
                double fixFlotQuantity = Common.Tools.GetDblColumnValue(dtblTemp.Rows[curTableRowIndex]["flotQuantity"]);
                double preFlotQuantity = Common.Tools.GetDblColumnValue(quantityText.ControlValue);
                if (fixFlotQuantity != preFlotQuantity)
                {
                    isNoChanged = false;
                }
                //当前日期日期做格式转换记性设备
                ExDatePicker reguireDateText = (ExDatePicker)HandleEventHelper.FindControl("fdtmRequireDate", form);
                string fixReguireDate = "";
                string preReguireDate = "";
                // Dates are compared as yyyy-MM-dd strings; a conversion failure on either side
                // counts as a change.
                try
                {
                    DateTime fixReguireDateTime = Convert.ToDateTime(Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fdtmRequireDate"]));
                    fixReguireDate = fixReguireDateTime.ToString("yyyy-MM-dd");
                    preReguireDate = Convert.ToDateTime(Common.Tools.GetStringColumnValue(reguireDateText.ControlValue)).ToString("yyyy-MM-dd");
                    if (fixReguireDate != preReguireDate)
                    {
                        isNoChanged = false;
                    }
                }
                catch
                {
                    //如果指定范围内产生异常,则用户修改次日期修改过
                    isNoChanged = false;
                }
                //判断备注信息是否改变
                ExTextBox fchrMemoText = (ExTextBox)HandleEventHelper.FindControl("fchrMemo", form);
                string fixFchrMemo = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrMemo"]);
                string preFchrMemo = Common.Tools.GetStringColumnValue(fchrMemoText.ControlValue);
                // The memo check can still set false after the date check, so every field is
                // examined and none short-circuits the others.
                if (fixFchrMemo != preFchrMemo)
                {
                    isNoChanged = false;
                }
            }
            return isNoChanged;
        }
        /// <summary>
        /// //清空物料选项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ClearRefText(object sender, ExternalMethodCallArgs args)
        {
            // No caption check is made here, so the three cases below apply on any form.
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            //定义接口的新实例
            IValueControl actIDControl = (IValueControl)HandleEventHelper.FindControl("存货id", form);
            //得到存货ID值
            string preActID = actIDControl.ControlValue;
            //定义参照控件的新实例
            RefControl txtBarCode = (RefControl)HandleEventHelper.FindControl("条码", form);
            // First case: the barcode is empty and its EnableControl reads true, so the inventory
            // id is cleared. Second case: there is no id, so the barcode box is reset. Third case:
            // there is an id, so the box shows the item name looked up by that id.
            if (txtBarCode.ControlValue == "" && Common.Tools.GetBoolColumnValue(txtBarCode.EnableControl))
            {
                //存货改变，清空存货ID
                actIDControl.ControlValue = "";
            }
            else if (preActID.Equals(""))
            {
                // Only the first Button child is checked. If it has focus the handler returns and
                // the text stays, otherwise the reset runs; with no Button child the reset also
                // runs.
                for (int i = 0; i < txtBarCode.Controls.Count; i++)
                {
                    if (txtBarCode.Controls[i] is Button)
                    {
                        if (!txtBarCode.Controls[i].Focused)
                            break;
                        else
                            return;
                    }
                }
                // Clears the text and enables the control, its EnableControl flag and its text
                // box, so a barcode can be typed again.
                txtBarCode.TextBox.Text = "";
                txtBarCode.Enabled = true;
                txtBarCode.EnableControl = "True";
                txtBarCode.TextBox.Enabled = true;
            }
            else
            {
                // The query is parameterized by the stored id and expects it to match an Item row,
                // because Rows[0] is read without a count check.
                string strSql = @"select fchrItemName from Item where fchrItemID = @ItemID";
                DataSet dsTemp = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql, new SqlParameter("@ItemID", preActID));
                DataTable dtblTemp = dsTemp.Tables[0];
                txtBarCode.TextBox.Text = Common.Tools.GetStringColumnValue(dtblTemp.Rows[0]["fchrItemName"]);
            }
        }

        /// <summary>
        /// 修改需求单，则选择需求单时最后输入的需求日期赋值到需求单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeRequireDate(object sender, ExternalMethodCallArgs args)
        {
            // Every failure in this handler, including the casts below, is caught and logged, and
            // the handler returns normally.
            try
            {
                HandleEvent handleEvent = args.HandleEvent;
                // The cast to frmDetail happens before the caption test, so it runs for any source
                // form.
                frmDetail sourceFormTemp = (frmDetail)handleEvent.SourceForm;
                ExDatePicker txtRequireDate = (ExDatePicker)HandleEventHelper.FindControl("fdtmRequireDate", handleEvent.SourceForm);
                // The NAME382 grid is found on the main form, and its DataSet's DTDetail table
                // supplies the dates.
                ExUltraGrid extdgDetail = ((ExUltraGrid)HandleEventHelper.FindControl("NAME382", handleEvent.InitFormClass.MainForm));
                //获得主表所有数据
                DataSet dsetTemp = ((DataSet)extdgDetail.DataSource);
                //主表数据
                DataTable dtblTemp = dsetTemp.Tables["DTDetail"];
                // HasEmptyRow reports whether the grid ends with a blank entry row; that row is
                // skipped when choosing the date.
                bool isHasEmpty = HandleEvent.HasEmptyRow(handleEvent.InitFormClass.DGrid, dtblTemp); //表格 最后面有没有空行
                if (sourceFormTemp.Text != UFIDA_Retail_InputData.RES_STR_INFO_0170)
                {
                    return;
                }

                if (dtblTemp != null && dtblTemp.Rows.Count >= 1)
                {
                    // With a single row that is the blank row, nothing changes. With 4 rows and a
                    // trailing blank, index 2 is used. With 4 rows and no blank, index 3 is used.
                    if ((dtblTemp.Rows.Count == 1) && isHasEmpty)
                    {
                        //这个什么都不做
                    }
                    else
                    {
                        //如果有空行，取倒数第二行的日期值，否则取最后一行的日期值
                        if (isHasEmpty)
                        {
                            // The cell is written through ToString(), so a DBNull date reaches the
                            // picker as an empty string.
                            txtRequireDate.ControlValue = dtblTemp.Rows[dtblTemp.Rows.Count - 2]["fdtmrequiredate"].ToString();
                        }
                        else
                        {
                            txtRequireDate.ControlValue = dtblTemp.Rows[dtblTemp.Rows.Count - 1]["fdtmrequiredate"].ToString();
                        }
                    }

                }
            }
            catch (Exception exception2)
            {
                // Only the message is logged, and the picker keeps its earlier value.
                Logger.WriteLine(exception2.Message);
            }

        }

        /// <summary>
        /// 判断要货单条码枪单据移动是否需要刷新单据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void OutBillMoveUpdateInfo(object sender, ExternalMethodCallArgs args)
        {
            //经讨论确定：按修改了数量、日期、批号、库位四个字段
            Control ctrl = sender as Control;
            // Compares quantity, production date, batch code and position between the current
            // detail row and the form controls. It runs only on forms whose caption differs from
            // RES_STR_INFO_0170.
            Form form = ctrl.FindForm();
            //业务单据录入
            if (!form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                // While the Ok button's Tag is true, the move follows UpdateData's own Ok click
                // and no comparison or prompt happens.
                Control btnOk = HandleEventHelper.FindControl("NAME381", form);
                if (btnOk != null)
                {
                    CommandButton cmdOk = btnOk as CommandButton;
                    if (cmdOk.Tag != null && Common.Tools.GetBoolColumnValue(cmdOk.Tag))
                    {
                        return;
                    }
                }
                bool isHasChanged = false;
                DataTable dtblTemp = args.HandleEvent.GetDetailTable();
                ExNumbericText quantityText = (ExNumbericText)HandleEventHelper.FindControl("flotQuantity", form);
                int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                int curTableRowIndex = GetCurrentTableRowIndex(dtblTemp, curIndex);
                // Both quantities pass through the same FormatText(..., "Q") step before
                // conversion, so the stored and typed values are compared after identical
                // formatting rather than raw.
                double fixFlotQuantity = Common.Tools.GetDblColumnValue(Common.Tools.FormatText(Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["flotQuantity"]), "Q"));
                double preFlotQuantity = Common.Tools.GetDblColumnValue(Common.Tools.FormatText(quantityText.ControlValue, "Q"));
                if (fixFlotQuantity != preFlotQuantity)
                {
                    isHasChanged = true;
                }
                //当前生产日期做格式转换记性设备
                ExTextBox txtProductDate = (ExTextBox)HandleEventHelper.FindControl("fdtmproducedate", form);
                // An empty production date is allowed on either side, and two empty values compare
                // equal.
                string fixFdtmProduceDate = "";
                string preFdtmProduceDate = "";
                // Only non-empty dates are parsed and reduced to yyyy-MM-dd. A parse failure on
                // either side counts as a change.
                try
                {
                    fixFdtmProduceDate = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fdtmproducedate"]);
                    if (!fixFdtmProduceDate.Equals(""))
                    {
                        DateTime fixFdtmProduceDateTime = Convert.ToDateTime(fixFdtmProduceDate);
                        fixFdtmProduceDate = fixFdtmProduceDateTime.ToString("yyyy-MM-dd");
                    }
                    preFdtmProduceDate = txtProductDate.ControlValue;
                    if (!preFdtmProduceDate.Equals(""))
                    {
                        preFdtmProduceDate = Convert.ToDateTime(preFdtmProduceDate).ToString("yyyy-MM-dd");
                    }
                    if (fixFdtmProduceDate != preFdtmProduceDate)
                    {
                        isHasChanged = true;
                    }
                }
                catch
                {
                    //如果指定范围内产生异常,则用户修改次日期修改过
                    isHasChanged = true;
                }
                //判断批号是否改变
                ExTextBox txtBatchCode = (ExTextBox)HandleEventHelper.FindControl("fchrbatchcode", form);
                // The batch code is compared as plain text between the row and the fchrbatchcode
                // box.
                string fixFchrbatchcode = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrbatchcode"]);
                string preFchrbatchcode = Common.Tools.GetStringColumnValue(txtBatchCode.ControlValue);
                if (fixFchrbatchcode != preFchrbatchcode)
                {
                    isHasChanged = true;
                }

                //判断库位是否改变
                RefControl txtPosName = HandleEventHelper.FindControl("fchrPosName", form) as RefControl;
                // Both ids default to empty so the position check is simply skipped when it cannot
                // run.
                string fixFchrPosID = "", preFchrPosID = "";
                // Position is compared only when the form has the fchrPosName reference and the
                // table has fchrPosID. The id held in ControlValue is compared, not the displayed
                // name.
                if (txtPosName != null && dtblTemp.Columns.Contains("fchrPosID"))
                {
                    fixFchrPosID = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrPosID"]);
                    preFchrPosID = Common.Tools.GetStringColumnValue(txtPosName.ControlValue);
                    if (fixFchrPosID != preFchrPosID)
                    {
                        isHasChanged = true;
                    }
                }
                //询问是否替换
                if (isHasChanged && RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0019) == DialogResult.Yes)
                {
                    // Yes restores the batch code, production date, quantity and, when the columns
                    // exist, the position id and its displayed RefName from the stored row.
                    txtBatchCode.ControlValue = fixFchrbatchcode;
                    txtProductDate.ControlValue = fixFdtmProduceDate;
                    //使用登账数量精度
                    quantityText.ControlValue = fixFlotQuantity.ToString(SysPara.FormatQuantity());
                    if (txtPosName != null)
                    {
                        if (dtblTemp.Columns.Contains("fchrPosID"))
                        {
                            txtPosName.ControlValue = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrPosID"]);
                        }
                        if (dtblTemp.Columns.Contains("fchrPosName"))
                        {
                            txtPosName.RefName = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrPosName"]);
                        }
                    }
                    //将HasChange设置为false,使其未有修改，否则容易产生负库存
                    IEditForm mainForm = (IEditForm)form;
                    // Only the Yes branch clears the flag. Answering No, or finding no difference,
                    // leaves HasChanged as it was.
                    mainForm.HasChanged = false;
                }
            }
        }
        /// <summary>
        /// 判断要货单条码枪单据移动是否需要刷新单据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool IsNoOutBillMoveUpdate(object sender, ExternalMethodCallArgs args)
        {
            // Mirrors OutBillMoveUpdateInfo's four comparisons but returns the result. It returns
            // true when nothing differs, when UpdateData's Ok flag is set, or when the caption
            // equals RES_STR_INFO_0170.
            bool isNoChanged = true;
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            //确认修改后的值
            //业务单据录入
            if (!form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                Control btnOk = HandleEventHelper.FindControl("NAME381", form);
                if (btnOk != null)
                {
                    CommandButton cmdOk = btnOk as CommandButton;
                    if (cmdOk.Tag != null && Common.Tools.GetBoolColumnValue(cmdOk.Tag))
                    {
                        // Resets the flag UpdateData set, so only the first move after its Ok
                        // click is reported as unchanged.
                        cmdOk.Tag = false;
                        return isNoChanged;
                    }
                }

                DataTable dtblTemp = args.HandleEvent.GetDetailTable();
                ExNumbericText quantityText = (ExNumbericText)HandleEventHelper.FindControl("flotQuantity", form);
                int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                int curTableRowIndex = GetCurrentTableRowIndex(dtblTemp, curIndex);
                // Quantities are formatted with "Q" before conversion, matching the comparison in
                // OutBillMoveUpdateInfo.
                double fixFlotQuantity = Common.Tools.GetDblColumnValue(Common.Tools.FormatText(Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["flotQuantity"]), "Q"));
                double preFlotQuantity = Common.Tools.GetDblColumnValue(Common.Tools.FormatText(quantityText.ControlValue, "Q"));
                if (fixFlotQuantity != preFlotQuantity)
                {
                    isNoChanged = false;
                }
                //当前是生产日期做格式转换记性设备
                ExTextBox produceDateText = (ExTextBox)HandleEventHelper.FindControl("fdtmproducedate", form);
                string fixProduceDate = "";
                string preRequireDate = "";
                try
                {
                    fixProduceDate = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fdtmproducedate"]);
                    if (!fixProduceDate.Equals(""))
                    {
                        DateTime fixProduceDateTime = Convert.ToDateTime(fixProduceDate);
                        fixProduceDate = fixProduceDateTime.ToString("yyyy-MM-dd");
                    }
                    // preRequireDate holds the fdtmproducedate control's value here. An empty
                    // value stays empty, and anything else is reduced to yyyy-MM-dd.
                    preRequireDate = produceDateText.ControlValue;
                    if (!preRequireDate.Equals(""))
                    {
                        preRequireDate = Convert.ToDateTime(preRequireDate).ToString("yyyy-MM-dd");
                    }
                    if (fixProduceDate != preRequireDate)
                    {
                        isNoChanged = false;
                    }
                }
                catch
                {
                    //如果指定范围内产生异常,则用户修改次日期修改过
                    isNoChanged = false;
                }
                //判断批号是否改变
                ExTextBox fchrbatchcodeText = (ExTextBox)HandleEventHelper.FindControl("fchrbatchcode", form);
                string fixFchrbatchcode = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrbatchcode"]);
                string preFchrbatchcode = Common.Tools.GetStringColumnValue(fchrbatchcodeText.ControlValue);
                if (fixFchrbatchcode != preFchrbatchcode)
                {
                    isNoChanged = false;
                }

                //判断库位是否改变
                RefControl fchrPosIDText = HandleEventHelper.FindControl("fchrPosName", form) as RefControl;
                string fixFchrPosID = "", preFchrPosID = "";
                // As in OutBillMoveUpdateInfo, position ids are compared only when both the
                // control and the fchrPosID column exist.
                if (fchrPosIDText != null && dtblTemp.Columns.Contains("fchrPosID"))
                {
                    fixFchrPosID = Common.Tools.GetStringColumnValue(dtblTemp.Rows[curTableRowIndex]["fchrPosID"]);
                    preFchrPosID = Common.Tools.GetStringColumnValue(fchrPosIDText.ControlValue);
                    if (fixFchrPosID != preFchrPosID)
                    {
                        isNoChanged = false;
                    }
                }
            }
            return isNoChanged;
        }

        /// <summary>
        /// 根据返回数据修改模版数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void UpdateData(object sender, ExternalMethodCallArgs args)
        {
            Control ctrl = sender as Control;
            Form form = ctrl.FindForm();
            IValueControl valueCtrl = null;
            //是否修改为整单自由项状态
            valueCtrl = (IValueControl)HandleEventHelper.FindControl("ChangeID", form);
            // ChangeID reads "1" after MoveDetailItem has entered free-item mode; together with
            // fbitFree it selects the expansion branch below.
            string strTemp = valueCtrl.ControlValue;

            //是否自由项
            valueCtrl = (IValueControl)HandleEventHelper.FindControl("fbitFree", form);
            bool isBitFree = Common.Tools.GetBoolColumnValue((valueCtrl.ControlValue));
            bool isBtnOk = false;
            int btnOkWidth = 0;

            //条码名
            string ctrlName = null;
            string strTemp2 = null;
            //条码与自由项对应信息
            ArrayList arrMap = new ArrayList();
            string[] strParameter;
            //为了防止关闭，尝试读取的方式
            try
            {
                //给数据项
                string ctrlValue = null;
                // ParameterControl is a comma-separated list of control names, and each non-empty
                // value is stored as "name^value". For example, "fchrMemo,fchrBatch" with only the
                // memo set to x gives one entry, "fchrMemo^x". Any failure ends the collection
                // silently and keeps the entries already added.
                strParameter = args.ConfigNode.Attributes["ParameterControl"].Value.Split(",".ToCharArray());
                for (int i = 0; i < strParameter.Length; i++)
                {
                    valueCtrl = (IValueControl)HandleEventHelper.FindControl(strParameter[i], form);
                    ctrlValue = valueCtrl.ControlValue;
                    if (!ctrlValue.Equals(""))
                    {
                        arrMap.Add(strParameter[i] + "^" + ctrlValue);
                    }
                }
            }
            catch
            {
                //如果关闭，则不处理
            }
            //需考虑当修改为录入自由项状态时，需要求锁定条码商品的数量为0且不可录入
            valueCtrl = HandleEventHelper.FindControl("条码", form) as IValueControl;
            //20080730为使WPF一致性，调整使用录入自由项时数量平台不锁定
            if (isBitFree && strTemp.Equals("1"))
            {
                #region 录入模式是录入自由项且修改为录入自由项状态
                // With XmlResolver set to null, no external resources are resolved while
                // FreeItemXML loads. The XML needs a Root element whose children each describe one
                // row through their attributes.
                XmlDocument xdocFreeItem = new XmlDocument();
                xdocFreeItem.XmlResolver = null;
                valueCtrl = (IValueControl)HandleEventHelper.FindControl("FreeItemXML", form);
                xdocFreeItem.LoadXml(valueCtrl.ControlValue);
                XmlNode rootNode = xdocFreeItem.SelectSingleNode("Root");
                XmlNode node;
                //为当前行的TABLE赋值
                string attributeName = "";
                string attributeValue = "";
                //表格已现实的数据表
                DataSet dsetTemp1 = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
                DataTable dtblTemp1 = dsetTemp1.Tables["DTDetail"];
                int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                // All rows are inserted at curTableRowIndex, the table index of the grid's current
                // row.
                int curTableRowIndex = GetCurrentTableRowIndex(dtblTemp1, curIndex);
                DataRow drow;
                // Children are walked from last to first. The last one overwrites the current row,
                // and each earlier one becomes a new row inserted at curTableRowIndex. With 3
                // children at row 5, the rows end as child0 at 5, child1 at 6 and child2 at 7,
                // which is document order.
                int childCount = rootNode.ChildNodes.Count;
                for (int i = childCount - 1; i >= 0; i--)
                {
                    node = rootNode.ChildNodes[i];
                    //如果是第一个赋值操作
                    if (i.Equals(childCount - 1))
                    {
                        drow = dtblTemp1.Rows[curTableRowIndex];
                    }
                    else
                    {
                        drow = dtblTemp1.NewRow();
                        for (int j = 0; j < dtblTemp1.Columns.Count; j++)
                        {
                            // The copy is taken from whatever row sits at curTableRowIndex at that
                            // moment; after the first insert that is the previous copy, so columns
                            // a node does not set carry over from it.
                            drow[j] = dtblTemp1.Rows[curTableRowIndex][j];
                        }
                    }
                    for (int j = 0; j < node.Attributes.Count; j++)
                    {
                        attributeName = node.Attributes[j].Name;
                        attributeValue = node.Attributes[j].Value;
                        // An attribute is applied only if a column with the same name exists and
                        // the value is non-empty, so an empty attribute keeps the copied value.
                        if (dtblTemp1.Columns.Contains(attributeName) && !attributeValue.Equals(""))
                        {
                            drow[attributeName] = attributeValue;
                        }
                    }
                    //移动映射值
                    for (int j = 0; j < arrMap.Count; j++)
                    {
                        ctrlName = arrMap[j].ToString().Split("^".ToCharArray())[0];
                        strTemp2 = arrMap[j].ToString().Split("^".ToCharArray())[1];
                        if (dtblTemp1.Columns.Contains(ctrlName))
                        {
                            drow[ctrlName] = strTemp2;
                        }
                    }
                    // Re-read for each child node. It lists the user-defined fields of class 要货单体
                    // whose fbitUsed and fbitInputList are both nonzero, and each field with a
                    // matching control and column gets that control's value.
                    DataTable dtblDicDb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, @"select fchrDicDbName from RMUserDefBase where fchrClass='要货单体' and not ( fbitUsed = 0 OR fbitInputList=0) ");
                    if (dtblDicDb != null && dtblDicDb.Rows.Count > 0)
                    {
                        for (int k = 0; k < dtblDicDb.Rows.Count; k++)
                        {
                            string dicDbName = Common.Tools.GetStringColumnValue(dtblDicDb.Rows[k][0]);
                            valueCtrl = HandleEventHelper.FindControl(dicDbName, form) as IValueControl;
                            if (valueCtrl != null && dtblTemp1.Columns.Contains(dicDbName))
                            {
                                drow[dicDbName] = valueCtrl.ControlValue;
                            }
                        }
                    }
                    //对GUid类型的进行特殊处理
                    if (dtblTemp1.Columns["fchrGUID"].DataType.Name == "Guid")
                    {
                        drow["fchrGUID"] = DBNull.Value;
                    }
                    else
                    {
                        drow["fchrGUID"] = "";
                    }
                    // New rows are inserted and the grid is told through OnDataGridAfterRowInsert.
                    // The reused original row raises OnDataGridModified with its list index
                    // instead.
                    if (!i.Equals(childCount - 1))
                    {
                        dtblTemp1.Rows.InsertAt(drow, curTableRowIndex);
                        args.HandleEvent.InitFormClass.DGrid.OnDataGridAfterRowInsert(args.HandleEvent.InitFormClass.DGrid, new RowEventArgs(args.HandleEvent.InitFormClass.DGrid.Rows.GetRowWithListIndex(curTableRowIndex)));
                    }
                    else
                    {
                        args.HandleEvent.InitFormClass.DGrid.OnDataGridModified(args.HandleEvent.InitFormClass.DGrid, new RowEventArgs(args.HandleEvent.InitFormClass.DGrid.Rows.GetRowWithListIndex(dtblTemp1.Rows.IndexOf(drow))));
                    }

                }
                //行数回到最初的那一行
                args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex = childCount + curIndex - 1;
                //进行平台修改处理
                Control btnOk = HandleEventHelper.FindControl("NAME381", form);
                if (btnOk != null)
                {
                    CommandButton cmdOk = btnOk as CommandButton;

                    Button btnTemp = cmdOk.GetButton(DetailCommand.Ok) as Button;
                    btnOkWidth = btnTemp.Width;

                    isBtnOk = btnTemp.Visible;

                    if (!isBtnOk)
                    {
                        btnTemp.Visible = true;
                        btnTemp.Width = 0;
                    }

                    cmdOk.Tag = true;
                    btnTemp.PerformClick();

                    // Width and visibility are restored after the click, so a button that was
                    // hidden stays hidden to the user.
                    btnTemp.Width = btnOkWidth;
                    if (!isBtnOk)
                    {
                        btnTemp.Visible = false;
                    }
                }
                #endregion
            }
            //业务单据录入
            else if (form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                //为第一行之后的数据赋值
                DataSet dsetTemp = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
                // This branch handles the RES_STR_INFO_0170 form when the free-item conditions do
                // not hold.
                DataTable dtblTemp = dsetTemp.Tables["DTDetail"];
                int curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                // A blank row is appended when the last row already has an item id, so the table
                // keeps a trailing empty entry row; an empty last row adds nothing. The table must
                // have at least one row.
                if (!dtblTemp.Rows[dtblTemp.Rows.Count - 1]["fchritemid"].ToString().Equals(""))
                {
                    //如果存货id不为空,则添加新行
                    //PAC040423-1074:要货单（录入）保存时存货id为什么是否来自条码
                    dtblTemp.Rows.Add(dtblTemp.NewRow());
                }

                //进行平台修改处理
                Control btnOk = HandleEventHelper.FindControl("NAME381", form);
                if (btnOk != null)
                {
                    CommandButton cmdOk = btnOk as CommandButton;

                    Button btnTemp = cmdOk.GetButton(DetailCommand.Ok) as Button;
                    btnOkWidth = btnTemp.Width;

                    isBtnOk = btnTemp.Visible;

                    if (!isBtnOk)
                    {
                        btnTemp.Visible = true;
                        btnTemp.Width = 0;
                    }

                    cmdOk.Tag = true;
                    // The button is selected and focused before PerformClick, then restored to its
                    // old width and left hidden.
                    btnTemp.Select();
                    btnTemp.Focus();
                    btnTemp.PerformClick();

                    btnTemp.Width = btnOkWidth;
                    btnTemp.Visible = false;
                }

                // The current index is read again after the click before it is compared with
                // GetTableRowsCount(dtblTemp) - 1 to decide whether the barcode control is
                // re-enabled.
                curIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                if (curIndex == Business.Common.BusinessHelper.GetTableRowsCount(dtblTemp) - 1)
                {
                    RefControl txtBarCode = (RefControl)HandleEventHelper.FindControl("条码", form);
                    txtBarCode.TextBox.Enabled = true;
                    txtBarCode.EnableControl = "True";
                }
            }
        }
        /// <summary>
        /// 修改临时表的数据
        /// </summary>
        /// <param name="sender">源</param>
        /// <param name="args">参数信息</param>
        public void UpdateTempData(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control ctrl = sender as Control;
                Form form = ctrl.FindForm();
                //得到单据形式 表单录入 批量录入
                Form grdForm = ((Control)args.HandleEvent.InitFormClass.DGrid).FindForm();
                ExNumbericText minusPieceNumber = (ExNumbericText)HandleEventHelper.FindControl("fintMinus", grdForm);
                if (form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170)) //业务单据录入
                {
                    DataSet dsetTemp = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;//当前DataGrid的数据源
                    DataTable dtblTemp = dsetTemp.Tables["DTDetail"];//数据源里面的存储表
                    string valueItem = string.Empty;//获取列的名称
                    
                    // flotPoint is preferred and 积分 is the fallback. Without a point column,
                    // flotTotalPoint or flotQuantity, nothing is computed.
                    if (dtblTemp.Columns.Contains("flotPoint"))
                    {
                        valueItem = "flotPoint";
                    }
                    else if (dtblTemp.Columns.Contains("积分"))
                    {
                        valueItem = "积分";
                    }
                    if (!dtblTemp.Columns.Contains("flotTotalPoint") || !dtblTemp.Columns.Contains("flotQuantity") || string.IsNullOrEmpty(valueItem))
                    {
                        return;
                    }
                    // Rows are walked bottom-up and deleted rows are skipped. The walk stops at
                    // the first row whose flotMoney is filled, so only the trailing rows without
                    // money are computed. If rows 0 to 2 have money and rows 3 and 4 do not, rows
                    // 4 and 3 are processed.
                    for (int index = dtblTemp.Rows.Count - 1; index >= 0; index--)
                    {
                        if (dtblTemp.Rows[index].RowState!=DataRowState.Deleted)
                        {
                            if (dtblTemp.Rows[index]["flotMoney"] != DBNull.Value && dtblTemp.Rows[index]["flotMoney"].ToString().Trim() != String.Empty)
                            {
                                break; //如果金额此行已更新，则前面行不再更新
                            }
                            double quantity = Common.Tools.GetDblColumnValue(dtblTemp.Rows[index]["flotquantity"]);
                            double point = Common.Tools.GetDblColumnValue(dtblTemp.Rows[index]["flotQuotePrice"]);
                            // flotMoney is quantity times flotQuotePrice, so 3 at 12.5 gives 37.5.
                            // flotTotalPoint stores quantity times the point value as a float.
                            dtblTemp.Rows[index]["flotMoney"] = quantity * point;
                            double salePoint = Common.Tools.GetDblColumnValue(dtblTemp.Rows[index][valueItem]);
                            dtblTemp.Rows[index]["flotTotalPoint"] = Convert.ToSingle(quantity * salePoint);
                            // Convert.ToInt32 rounds half to even, so 2.5 adds 2 and 3.5 adds 4.
                            // An empty fintMinus text throws FormatException here.
                            minusPieceNumber.ControlValue = Convert.ToString(Convert.ToInt32(minusPieceNumber.ControlValue) + Convert.ToInt32(quantity * salePoint));

                        }
                    }
                  }
            }
            catch(Exception ex)
            {
                // Exceptions are logged in full and the handler returns. Rows updated before the
                // failure keep their new values.
                Logger.WriteLine(ex.ToString());
            }
        }
    }
}
