/*
 * These are event handlers and validators for retail voucher-entry forms, all working through
 * SysPara settings, controls looked up by ID with HandleEventHelper.FindControl, and the rows of
 * the detail DataTable. A Shown handler sets which controls and toolbar buttons are enabled on a
 * franchise store's outbound voucher, using the first detail row and the LeagueShopTransferValue
 * parameter. Boolean validators warn and return false when a required field is left empty. The
 * detail-form handlers reach the main form's "DTDetail" table through grid "NAME382" and treat
 * index Count-2 as the newest entered row. From there they copy item defaults, ask about duplicate
 * rows and delete the new rows on refusal, or fill lunar dates and use quantities from helper
 * lookups.
 */
using System;
using System.Text;
using UFIDA.Retail.Components;
using System.Data;
using UFIDA.Retail.Common;
using System.Windows.Forms;
using UFIDA.Retail.Interfaces;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// Runs two passes, each only when the form title matches the outbound-voucher title
        /// (simplified or traditional spelling), BackSystem is one of the two values tested and
        /// StoreType equals the franchise value. The first pass sets the target-area, business-type
        /// and type-combo controls from the voucher type in the first data row. The second pass
        /// locks toolbar buttons when the detail refers to a linked voucher. EnableControl takes
        /// strings, so states are written as "True"/"False" text.
        /// </summary>
        private void MainDetailEditInitialized_Shown(object sender, EventArgs e)
        {
            //连锁店，在明细界面加载完成后，处理收货提示信息：1.对单据类型进行判断，2.是商品退货，则：百货功能一 屏蔽，3.加盟店放弃标记
            string fstrStoreType = SysPara.GetString("StoreType");
            // The sender must be a control hosted on a frmMain; its Text, init grid and detail
            // table are all read through this form.
            Form thisForm = (sender as Control).FindForm();
            if (((thisForm as frmMain).Text.Contains("店存出库单")) || ((thisForm as frmMain).Text.Contains("店存出庫單")))
            {
                if ((SysPara.GetString("BackSystem") == "DRP280") || (SysPara.GetString("BackSystem") == "DRP860"))
                {
                    if (fstrStoreType == "加盟店")
                    {
                        //百货功能一
                        RefControl fchrInStoreDefineIDControl = HandleEventHelper.FindControl("fchrInStoreDefineID", thisForm) as RefControl;
                        RefControl fchrBusinessTypeIDControl = HandleEventHelper.FindControl("fchrBusinessTypeID", thisForm) as RefControl;
                        //出库单类型
                        DataSet ds = ((thisForm as frmMain).init.DGrid.DataSource as DataSet);
                        DataTable dt = ds.Tables[0];
                        // With no rows, this return ends the whole handler, so the second pass
                        // below is skipped as well.
                        if (dt.Rows.Count == 0) return;
                        String flag = dt.Rows[0]["ftinOutVouchType"].ToString();
                        ExComboBox ftinOutVouchType = HandleEventHelper.FindControl("ftinOutVouchType", thisForm) as ExComboBox;
                        // Value "12" enables the target area, disables business type and sets the
                        // combo to resource 0157. Value "6" disables the target area, enables
                        // business type and sets resource 0156. Any other value disables both
                        // controls and leaves the combo unchanged.
                        if (flag == "12")
                        {
                            fchrInStoreDefineIDControl.EnableControl = "True";
                            fchrBusinessTypeIDControl.EnableControl = "False";
                            ftinOutVouchType.ControlValue = UFIDA_Retail_InputData.RES_STR_INFO_0157; //自出库单是零售出库
                        }
                        else
                        {
                            fchrInStoreDefineIDControl.EnableControl = "False";
                            if (flag == "6")
                            {
                                ftinOutVouchType.ControlValue = UFIDA_Retail_InputData.RES_STR_INFO_0156;//然后自己又普通批发出库
                                fchrBusinessTypeIDControl.EnableControl = "True";
                            }
                            else
                            {
                                fchrBusinessTypeIDControl.EnableControl = "False";
                            }
                        }
                    }
                }
            }
            // The same three guards are tested again. This pass does not depend on the first pass,
            // except that it is skipped when the first pass returned on an empty table.
            if (((thisForm as frmMain).Text.Contains("店存出库单")) || ((thisForm as frmMain).Text.Contains("店存出庫單")))
            {
                if ((SysPara.GetString("BackSystem") == "DRP280") || (SysPara.GetString("BackSystem") == "DRP860"))
                {
                    if (fstrStoreType == "加盟店")
                    {
                        // This reads the form's detail table through GetDetailTable, not the grid
                        // DataSet used in the first pass.
                        DataTable dtDetail = ((thisForm as frmMain).GetDetailTable());
                        ExComboBox VouchTypeControl = HandleEventHelper.FindControl("ftinOutVouchType", thisForm) as ExComboBox;
                        //调拨功能一 检查加盟店的单据配置，确定此单据是否是加盟店调拨业务过来的单据。
                        //1.根据配置是否影响到界面权限
                        if (dtDetail.Columns.Contains("fchrInOutVouchID"))
                        {
                            // Only a non-empty fchrInOutVouchID on the first detail row marks the
                            // voucher as coming from another voucher. Without one, the combo and
                            // buttons are left untouched and only the business-type step below
                            // runs.
                            if ((dtDetail.Rows.Count > 0) && (Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrInOutVouchID"]) != string.Empty))
                            {
                                VouchTypeControl.EnableControl = "false";
                                ExButton btnAdd = HandleEventHelper.FindControl("TBAR301", thisForm) as ExButton;
                                ExButton btnMemory = HandleEventHelper.FindControl("TBAR333", thisForm) as ExButton;
                                ExButton btnDel = HandleEventHelper.FindControl("TBAR309", thisForm) as ExButton;
                                ExButton btnClear = HandleEventHelper.FindControl("TBAR310", thisForm) as ExButton;
                                ExButton btnSelectItem = HandleEventHelper.FindControl("TBAR306", thisForm) as ExButton;
                                //根据错误的控制参数来进行默认处理
                                if (SysPara.GetString("LeagueShopTransferValue") == "1")
                                {
                                    btnAdd.EnableControl = "true";
                                    btnMemory.EnableControl = "true";
                                    btnDel.EnableControl = "true";
                                    btnClear.EnableControl = "true";
                                }
                                else if (SysPara.GetString("LeagueShopTransferValue") == "2")
                                {
                                    if (VouchTypeControl.ControlValue == "6")
                                    {
                                        btnAdd.EnableControl = "true";
                                        btnMemory.EnableControl = "true";
                                        btnDel.EnableControl = "true";
                                        btnClear.EnableControl = "true";
                                        btnSelectItem.EnableControl = "true";
                                    }
                                    else
                                    {
                                        btnAdd.EnableControl = "false";
                                        btnMemory.EnableControl = "false";
                                        btnDel.EnableControl = "false";
                                        btnClear.EnableControl = "false";
                                        btnSelectItem.EnableControl = "false";
                                    }
                                }
                                else if (SysPara.GetString("LeagueShopTransferValue") == "3")
                                {
                                    if (VouchTypeControl.ControlValue == "12")
                                    {
                                        btnAdd.EnableControl = "true";
                                        btnMemory.EnableControl = "true";
                                        btnDel.EnableControl = "true";
                                        btnClear.EnableControl = "true";
                                        btnSelectItem.EnableControl = "true";
                                    }
                                    else
                                    {
                                        btnAdd.EnableControl = "false";
                                        btnMemory.EnableControl = "false";
                                        btnDel.EnableControl = "false";
                                        btnClear.EnableControl = "false";
                                        btnSelectItem.EnableControl = "false";
                                    }
                                }
                                else if (SysPara.GetString("LeagueShopTransferValue") == "4")
                                {
                                    btnAdd.EnableControl = "false";
                                    btnMemory.EnableControl = "false";
                                    btnDel.EnableControl = "false";
                                    btnClear.EnableControl = "false";
                                    btnSelectItem.EnableControl = "false";
                                }
                                // A positive refer quantity on the first row overrides the
                                // parameter above. For example, with parameter "1" the four
                                // buttons are first enabled, then a refer quantity of 5 sets
                                // fbitConsult to "1" and disables all five.
                                if (Tools.GetDblColumnValue(dtDetail.Rows[0]["flotReferQuantity"]) > 0)
                                {
                                    ExTextBox fbitConsult = HandleEventHelper.FindControl("fbitConsult", thisForm) as ExTextBox;
                                    fbitConsult.ControlValue = "1";
                                    btnAdd.EnableControl = "false";
                                    btnMemory.EnableControl = "false";
                                    btnDel.EnableControl = "false";
                                    btnClear.EnableControl = "false";
                                    btnSelectItem.EnableControl = "false";
                                }
                                //2.关键字段的冻结显示-获取关联单据的期初量
                                for (int i = 0; i < dtDetail.Rows.Count; i++)
                                {
                                    // Every row's flotReferQuantity is copied into
                                    // flotOldQuantity.
                                    dtDetail.Rows[i]["flotOldQuantity"] = Tools.GetDblColumnValue(dtDetail.Rows[i]["flotReferQuantity"]);
                                }
                            }
                        }
                        // This runs for every franchise outbound voucher, whether or not a linked
                        // voucher ID was found.
                        RefControl fchrBusinessTypeIDControl = HandleEventHelper.FindControl("fchrBusinessTypeID", thisForm) as RefControl;
                        //2.开启加盟店业务类型
                        try
                        {
                            // Business type is disabled before SetSaleType fills it from the
                            // detail rows. The empty catch discards any exception from either
                            // step, so the form is still shown.
                            fchrBusinessTypeIDControl.EnableControl = "false";
                            //3.根据目标区域确定业务类型值
                            SetSaleType(dtDetail, fchrBusinessTypeIDControl);
                        }
                        catch
                        {
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 连锁店检查目标区域是否为空
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool IsNullLeagueTransferRequireWarehouse(object sender, ExternalMethodCallArgs args)
        {
            // Returns true, meaning the check passes, when the target-area control is disabled
            // (exact text "False"), hidden, or filled. It warns and returns false only when the
            // control is enabled, visible and empty.
            Form thisForm = (sender as Control).FindForm();
            RefControl fchrInStoreDefineIDControl = HandleEventHelper.FindControl("fchrInStoreDefineID", thisForm) as RefControl;
            if (fchrInStoreDefineIDControl.EnableControl == "False") //不可用时不弹出提示信息
                return true;
            //可用且可显示，并且没有填写，则提示
            if (fchrInStoreDefineIDControl.Visible == false)
                return true;
            else
            {
                // Only the exact empty string counts as missing; a value of spaces passes.
                if (!fchrInStoreDefineIDControl.ControlValue.Equals(""))
                    return true;
                else
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0094 /*"目标区域不可为空"*/);
            }
            return false;
        }

        /// <summary>
        /// 检查加盟店业务类型
        /// </summary>
        public bool IsNullBusinessType(object sender, ExternalMethodCallArgs args)
        {
            // This uses the same pass rules as the target-area check, applied to the business-type
            // control: disabled with exact text "False", hidden, or non-empty passes, and an empty
            // visible enabled control warns and fails.
            Form thisForm = (sender as Control).FindForm();
            RefControl fchrBusinessTypeIDControl = HandleEventHelper.FindControl("fchrBusinessTypeID", thisForm) as RefControl;
            if (fchrBusinessTypeIDControl.EnableControl == "False") //不可用时不弹出提示信息
                return true;
            //可用且可显示，并且没有填写，则提示
            if (fchrBusinessTypeIDControl.Visible == false) //不可见时不弹出提示信息
                return true;
            else
            {
                if (!fchrBusinessTypeIDControl.ControlValue.Equals(""))
                    return true;
                else
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0176 /*"业务类型非空"*/);
            }
            return false;
        }

        /// <summary>
        //连锁店设置NoLeagueShopTransfer-- 经前台和后台讨论，源头实际是 "LeagueShopTransfer"
        /// </summary>
        public void SetNoLeagueShopTransferValue(object sender, ExternalMethodCallArgs args)
        {
            // Stores the negation of the boolean LeagueShopTransfer as a text parameter. For
            // example, LeagueShopTransfer true writes NoLeagueShopTransfer = "False".
            bool leagueShopTransfer = SysPara.GetBoolean("LeagueShopTransfer");
            if (leagueShopTransfer)
            {
                SysPara.AddSysPara("NoLeagueShopTransfer", "False");
            }
            else
            {
                SysPara.AddSysPara("NoLeagueShopTransfer", "True");
            }
        }

        /// <summary>
        /// 验证非空会员
        /// </summary>
        public Boolean CheckVipConsumer(object sender, ExternalMethodCallArgs args)
        {
            // Passes whenever the member ID is non-blank after trimming, whatever the name field
            // holds. With a blank ID, focus moves to the name field and the message depends on
            // that field. A typed name gets the not-found message, and an empty name gets the
            // prompt to enter one. Both cases return false.
            Form thisForm = (sender as Control).FindForm();
            IValueControl fchrVipConsumerIDControl = HandleEventHelper.FindControl("fchrVipConsumerID", thisForm) as IValueControl;
            IValueControl fnarConsumerNameControl = HandleEventHelper.FindControl("fnarConsumerName", thisForm) as IValueControl;
            if (fchrVipConsumerIDControl.ControlValue.Trim().Equals(""))
            {
                if (!fnarConsumerNameControl.ControlValue.Trim().Equals(""))
                {
                    HandleEventHelper.FindControl("fnarConsumerName", thisForm).Focus();
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0095/*"该消费者名称不存在!"*/);
                }
                else
                {
                    HandleEventHelper.FindControl("fnarConsumerName", thisForm).Focus();
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0096/*"请输入消费者名称!"*/);
                }
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// 验证非空会员
        /// </summary>
        public Boolean CheckVipConsumerNotEmpty(object sender, ExternalMethodCallArgs args)
        {
            // The result depends only on the trimmed consumer name, and no message is shown when
            // it fails.
            Form thisForm = (sender as Control).FindForm();
            IValueControl fchrVipConsumerIDControl = HandleEventHelper.FindControl("fchrVipConsumerID", thisForm) as IValueControl;
            IValueControl fnarConsumerNameControl = HandleEventHelper.FindControl("fnarConsumerName", thisForm) as IValueControl;
            if (fnarConsumerNameControl.ControlValue.Trim().Equals(""))
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// 致电判断收款单结算方式是否都参数对应。
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void BackGatheringVouchInitialized(object sender, ExternalMethodCallArgs args)
        {
            // Runs the stored procedure procSettleStyleCheck and treats any result table that has
            // a row as a failure. The first cell of the first such table is shown and the form's
            // opening is cancelled through CancelOpen. The sender must be the frmMain being
            // opened.
            bool booContinue = true;
            try
            {
                System.Text.StringBuilder strBuilder = new System.Text.StringBuilder();
                strBuilder.Append("exec procSettleStyleCheck");
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strBuilder.ToString());
                // Tables are checked in order, and the method returns at the first non-empty one,
                // so only one message is ever shown.
                for (int i = 0; i < ds.Tables.Count; i++)
                {
                    if (ds.Tables[i].Rows.Count > 0)
                    {
                        RetailMessageBox.ShowExclamation(ds.Tables[i].Rows[0][0].ToString());
                        booContinue = false;
                        frmMain thisForm = (sender as frmMain);
                        thisForm.CancelOpen = true;
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                booContinue = false;
                RetailMessageBox.ShowExclamation(ex.Message);
            }
            // This is reached with booContinue false only after the catch, because the loop's own
            // failure path has already returned.
            if (!booContinue)
            {
                frmMain thisForm = (sender as frmMain);
                thisForm.CancelOpen = true;
                return;
            }
        }

        //进明细输入后：完善明细数据
        public void FinishFullItemCDefData(object sender, ExternalMethodCallArgs args)
        {
            // After detail entry, copies the item's default values from GetItemCDefData into the
            // newest rows that share one item ID. It walks back from Count-2 and stops at the
            // first row with a different item.
            Control thisControl = sender as Control;
            frmDetail thisDetailForm = thisControl.FindForm() as frmDetail;
            if (!thisDetailForm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170)) return;//非明细录入，则不作处理
            Form mainForm = thisDetailForm.MyParent;
            ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", mainForm) as ExUltraGrid;
            DataSet ds = (DataSet)grid.DataSource;
            DataTable dtDetail = ds.Tables["DTDetail"];
            if (!dtDetail.Columns.Contains("fchrItemID")) return;
            // Count-2 is taken as the newest entered row, and its item ID selects the default row.
            string itemId = Tools.GetStringColumnValue(dtDetail.Rows[dtDetail.Rows.Count - 2]["fchrItemID"]);
            DataRow drDefault = GetItemCDefData(itemId);
            if (drDefault == null) return;
            string fade = "";
            string itemidNew = "";
            for (int iRow = dtDetail.Rows.Count - 2; iRow >= 0; iRow--)
            {
                itemidNew = Tools.GetStringColumnValue(dtDetail.Rows[iRow]["fchrItemID"]);
                // This return ends the whole method, so only the unbroken run of same-item rows at
                // the end is updated.
                if (!itemId.Equals(itemidNew))
                {
                    return; //相同归类的商品不是紧接着添加的，不作处理（单据上已有该归类的商品）
                }
                for (int iCol = 0; iCol < drDefault.Table.Columns.Count; iCol++)
                {
                    fade = drDefault.Table.Columns[iCol].ColumnName;
                    // Contains also matches names like "fbitFree10", which maps to "fchrFree10". A
                    // false flag clears that detail column to "", and a true flag leaves the
                    // entered value alone.
                    if (fade.Contains("fbitFree"))
                    {
                        fade = fade.Replace("fbit", "fchr");
                        if (dtDetail.Columns.Contains(fade))
                        {
                            if (!Tools.GetBoolColumnValue(drDefault[iCol]))
                            {
                                dtDetail.Rows[iRow][fade] = "";
                            }
                        }
                    }
                    else
                    {
                        // Non-flag default columns are copied only when the detail table has a
                        // column of the same name; others are ignored.
                        if (dtDetail.Columns.Contains(fade))
                        {
                            dtDetail.Rows[iRow][fade] = drDefault[iCol];
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 检查明细录入是否重复
        /// </summary>
        public void CheckRequireDetail(object sender, ExternalMethodCallArgs args)
        {
            // Compares the current row with every earlier row on item, Free1 to Free10 and unit.
            // It then also requires the same require date, by day, and the same memo. On the first
            // match it asks the user. Yes keeps the row. No deletes the new rows, closes the
            // detail form and moves the grid to the earlier duplicate.
            Control thisControl = sender as Control;
            frmDetail thisDetailForm = thisControl.FindForm() as frmDetail;
            if (!thisDetailForm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170)) return;//非明细录入，则不作处理
            Form mainForm = thisDetailForm.MyParent;
            ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", mainForm) as ExUltraGrid;
            DataSet ds = (DataSet)grid.DataSource;
            DataTable dtDetail = ds.Tables["DTDetail"];
            if (!dtDetail.Columns.Contains("fchrItemID")) return;
            RefControl RefCondition = HandleEventHelper.FindControl("条码", (Form)thisDetailForm) as RefControl;
            // The compared row is one less than the grid's current row index, and only rows before
            // it are scanned.
            int curRow = grid.CurrentRowIndex - 1;
            // The Tag of the "条码" reference control gives how many rows the last entry added, and
            // that many rows are removed on refusal.
            int selNum = Convert.ToInt32(RefCondition.Tag);
            for (int i = 0; i < curRow; i++)
            {
                if (Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrItemID"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrItemID"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree1"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree1"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree2"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree2"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree3"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree3"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree4"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree4"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree5"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree5"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree6"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree6"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree7"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree7"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree8"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree8"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree9"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree9"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree10"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree10"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrUnitID"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrUnitID"]))
                {
                    // Both dates are formatted as yyyy-MM-dd before comparing, so rows on the same
                    // day with different times count as equal.
                    DateTime requireTime = Convert.ToDateTime(Tools.GetStringColumnValue(dtDetail.Rows[i]["fdtmrequiredate"]));
                    if (requireTime.ToString("yyyy-MM-dd") == Convert.ToDateTime(Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fdtmrequiredate"])).ToString("yyyy-MM-dd")
                     && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrMemo"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrMemo"]))
                    {
                        DialogResult result = RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0180);
                        if (DialogResult.Yes == result)
                        {
                            return;
                        }
                        else
                        {
                            //删除条码数量数
                            if (selNum == 1)
                                dtDetail.Rows[curRow].Delete();
                            else
                            {
                                // For several rows, deletion counts back from Count-2. For
                                // example, with Count 10 and selNum 3, rows 8, 7 and 6 are
                                // deleted.
                                int j = dtDetail.Rows.Count - 2;
                                for (int n = j; n > j - selNum; n--)
                                    dtDetail.Rows[n].Delete();
                            }
                            //删除明细新增的一行
                            thisDetailForm.Close();
                            // After the detail form closes, the grid's current row moves to index
                            // i, the earlier matching row.
                            grid.CurrentRowIndex = i;
                        }
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// 审核盘点单，检查明细录入是否重复
        /// </summary>
        public void CheckPDRequireDetail(object sender, ExternalMethodCallArgs args)
        {
            //配置检查
            if (!Tools.GetBoolSysPara("CheckSameHint"))
            {
                return;
            }
            // Runs only when CheckSameHint is on. It works like CheckRequireDetail, but the
            // duplicate key is item, Free1 to Free10, batch code and production date, with no
            // unit, date or memo test. The question names the earlier row's item name, code and
            // row number.
            Control thisControl = sender as Control;
            frmDetail thisDetailForm = thisControl.FindForm() as frmDetail;
            if (!thisDetailForm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170)) return;//非明细录入，则不作处理
            Form mainForm = thisDetailForm.MyParent;
            ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", mainForm) as ExUltraGrid;
            DataSet ds = (DataSet)grid.DataSource;
            DataTable dtDetail = ds.Tables["DTDetail"];
            if (!dtDetail.Columns.Contains("fchrItemID")) return;
            RefControl RefCondition = HandleEventHelper.FindControl("条码", (Form)thisDetailForm) as RefControl;
            int curRow = grid.CurrentRowIndex - 1;
            int selNum = Convert.ToInt32(RefCondition.Tag);
            // AcceptChanges commits pending edits and removes rows already in Deleted state before
            // the index scan, which shifts the indexes of the rows that follow. It runs after
            // curRow has been computed.
            dtDetail.AcceptChanges();
            for (int i = 0; i < curRow; i++)
            {
                if (Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrItemID"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrItemID"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree1"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree1"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree2"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree2"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree3"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree3"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree4"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree4"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree5"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree5"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree6"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree6"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree7"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree7"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree8"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree8"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree9"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree9"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree10"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrFree10"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrBatchCode"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fchrBatchCode"])
                    && Tools.GetStringColumnValue(dtDetail.Rows[i]["fdtmProduceDate"]) == Tools.GetStringColumnValue(dtDetail.Rows[curRow]["fdtmProduceDate"]))
                {
                    // The row number is shown from 1, so a match at index 0 is reported as row 1.
                    DialogResult result = RetailMessageBox.ShowQuestion(string.Format("解析出的{0}（{1}）与已有第{2}行商品重复，是否继续？", dtDetail.Rows[i]["fchrItemName"], dtDetail.Rows[i]["fchrItemCode"], (1 + i).ToString()));
                    if (DialogResult.Yes == result)
                    {
                        return;
                    }
                    else
                    {
                        //删除条码数量数
                        if (selNum == 1)
                            dtDetail.Rows[curRow].Delete();
                        else
                        {
                            int j = dtDetail.Rows.Count - 2;
                            for (int n = j; n > j - selNum; n--)
                                dtDetail.Rows[n].Delete();
                        }
                        //删除明细新增的一行
                        thisDetailForm.Close();
                        // After closing, the grid moves to the earlier duplicate; only the first
                        // match is ever handled.
                        grid.CurrentRowIndex = i;
                    }
                    return;
                }
            }
        }
        //SetItemLunarRequireDate
        public void SetItemLunarRequireDate(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Does nothing unless the detail table exists and has an fdtmLunarRequireDate
                // column. For each live row it rewrites the lunar date from fdtmRequireDate
                // through GetTempRequireDateValue. It also fills an empty flotLunarQuantity from
                // GetLunarQuantityValue. Any exception is logged and ends the loop, so the
                // remaining rows keep their old values.
                DataTable objTable = args.HandleEvent.GetDetailTable();
                if (objTable == null)
                {
                    return;
                }
                string strItemID = "";
                string strRequireDate = "";
                string strLunarRequireDate = "";
                System.Text.StringBuilder strBuilder = new System.Text.StringBuilder();
                if (objTable.Columns.Contains("fdtmLunarRequireDate"))  //值为日期类型时候判断
                {
                    for (int i = 0; i < objTable.Rows.Count; i++)
                    {
                        // Deleted rows are skipped because reading fields of a DataRow in Deleted
                        // state throws.
                        if ((objTable.Rows[i].RowState != DataRowState.Deleted) && (objTable.Rows[i].RowState != DataRowState.Detached))
                        {
                            strBuilder.Length = 0;
                            strItemID = Tools.GetStringColumnValue(objTable.Rows[i]["fchrItemID"]);
                            strRequireDate = Tools.GetStringColumnValue(objTable.Rows[i]["fdtmRequireDate"]);
                            strLunarRequireDate = Tools.GetStringColumnValue(objTable.Rows[i]["fdtmLunarRequireDate"]);
                            //转换化
                            objTable.Rows[i]["fdtmLunarRequireDate"] = GetTempRequireDateValue((string)strRequireDate);
                            if (objTable.Rows[i]["flotLunarQuantity"].ToString().Equals(""))
                            {
                                Object objOob = GetLunarQuantityValue(objTable.Rows[i]);
                                // DBNull leaves the quantity empty. Zero writes "", and any other
                                // value is written as text using SysPara.FormatQuantity. The
                                // (double) cast requires the returned object to be a boxed double.
                                if (objOob != System.DBNull.Value)
                                {
                                    if ((double)objOob != 0)
                                        objTable.Rows[i]["flotLunarQuantity"] = ((double)GetLunarQuantityValue(objTable.Rows[i])).ToString(SysPara.FormatQuantity());
                                    else
                                        objTable.Rows[i]["flotLunarQuantity"] = "";
                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.Write("[InputBarCodeData][SetUseQuantity]" + ex.Message);
            }
        }
        //设置使用量
        public void SetItemUseQuantity(object sender, ExternalMethodCallArgs args)
        {
            // Passes the handler's detail table to SetUseQuantity, which does the work.
            SetUseQuantity(args.HandleEvent.GetDetailTable());
        }
        /// <summary>
        /// 设置使用量
        /// </summary>
        private void SetUseQuantity(DataTable objTable)
        {
            // Fills flotUseQuantity only for rows that have an item ID and whose quantity is blank
            // or zero; rows with a non-zero quantity are never recomputed. For each such row it
            // builds a condition string of clauses that each start with And, and passes it to
            // BusinessHelper.GetUseQuantity. Any exception is logged and ends the loop.
            try
            {
                if (objTable == null)
                {
                    return;
                }
                string strItemID = "";
                string fade = "";
                string fchrQuantity = "";
                System.Text.StringBuilder strBuilder = new System.Text.StringBuilder();
                if (objTable.Columns.Contains("flotUseQuantity"))  //值为双浮点型时候判断
                {
                    for (int i = 0; i < objTable.Rows.Count; i++)
                    {
                        // A fresh builder per row keeps one row's clauses out of the next row's
                        // query.
                        strBuilder = new System.Text.StringBuilder();
                        strItemID = Tools.GetStringColumnValue(objTable.Rows[i]["fchrItemID"]);
                        if (!string.IsNullOrEmpty(strItemID))
                        {
                            fchrQuantity = Tools.GetStringColumnValue(objTable.Rows[i]["flotUseQuantity"]);
                            if (fchrQuantity.Equals("") || Tools.GetDblColumnValue(fchrQuantity.Trim()) == 0)    //当明细行使用量没有，或是零的时候才按SQL查找
                            {
                                for (int n = 1; n <= 10; n++)
                                {
                                    fade = Tools.GetStringColumnValue(objTable.Rows[i]["fchrFree" + n]);
                                    if (!fade.Equals(""))
                                    {
                                        strBuilder.Append(" And");
                                        // Only non-empty Free values add a clause, and single
                                        // quotes are removed from them. The batch, position and
                                        // production-date clauses below double their quotes
                                        // instead. For example, a row with only fchrFree2 set to
                                        // AB and an empty batch gives " And fchrFree2='AB'  And
                                        // IsNull(fchrBatchCode,'')='' ".
                                        strBuilder.AppendFormat(" fchrFree{0}='{1}' ", n.ToString(), fade.Replace("'", ""));
                                    }
                                }
                                if (objTable.Columns.Contains("fchrBatchCode"))
                                {
                                    strBuilder.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}' ", Tools.GetStringColumnValue(objTable.Rows[i]["fchrBatchCode"]).Replace("'", "''"));
                                }
                                if (objTable.Columns.Contains("fchrPosID"))
                                {
                                    // An empty position matches stored NULL, and a non-empty one
                                    // matches by equality.
                                    if (string.IsNullOrEmpty(Tools.GetStringColumnValue(objTable.Rows[i]["fchrPosID"])))
                                    {
                                        strBuilder.Append(" AND fchrPosID IS NULL ");
                                    }
                                    else
                                    {
                                        strBuilder.AppendFormat(" AND fchrPosID ='{0}' ", Convert.ToString(objTable.Rows[i]["fchrPosID"]).Replace("'", "''"));
                                    }
                                }
                                if (objTable.Columns.Contains("fdtmProduceDate"))
                                {
                                    // An empty production date matches NULL or empty values.
                                    // Otherwise both sides are converted with style 121 to 10
                                    // characters, so only the day part is compared.
                                    if (string.IsNullOrEmpty(Tools.GetStringColumnValue(objTable.Rows[i]["fdtmProduceDate"])))
                                    {
                                        strBuilder.Append(" AND ISNULL(fdtmProduceDate ,'')='' ");
                                    }
                                    else
                                        strBuilder.AppendFormat(" AND IsNull(convert(varchar(10),fdtmProduceDate,121) ,'')=convert(varchar(10),cast ('{0}' as datetime),121) ",
                                                             Convert.ToString(objTable.Rows[i]["fdtmProduceDate"]).Replace("'", "''"));
                                }
                                objTable.Rows[i]["flotUseQuantity"] = GetUseQuantityValue(strItemID, strBuilder.ToString());
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.Write("[InputBarCodeData][SetUseQuantity]" + ex.Message);
            }
        }
        /// <summary>
        /// Returns BusinessHelper.GetUseQuantity unchanged; strWhere must be the And-prefixed
        /// clause string built above.
        /// </summary>
        private double GetUseQuantityValue(string fchrItemID, string strWhere)
        {
            double dblQuantity = BusinessHelper.GetUseQuantity(fchrItemID, strWhere);
            return dblQuantity;
        }

        /// <summary>
        /// Returns BusinessHelper.GetOrderUseQuantity unchanged, taking the same item ID and
        /// clause-string arguments.
        /// </summary>
        private double GetOrderUseQuantityValue(string fchrItemID, string strWhere)
        {
            double dblQuantity = BusinessHelper.GetOrderUseQuantity(fchrItemID, strWhere);
            return dblQuantity;
        }

        /// <summary>
        /// 获取商品的指导价
        /// </summary>
        /// <param name="itemID">商品ID</param>
        /// <returns>指导价</returns>
        private double GetItemQuotePrice(string strItemID)
        {
            SqlConnection conn = new SqlConnection();

            // The connection string comes from the "SysConn" parameter, not
            // SysPara.ConnectionString as used by the settlement check.
            conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            string strSql = "";
            double quotePrice = 0;
            try
            {

                // A null item ID is treated as empty, and quotes are doubled before the ID is
                // placed in the SQL literal.
                strSql = string.Format("Select flotQuotePrice FROM ITEM WHERE fchrItemID='{0}' ", (strItemID ?? string.Empty).Replace("'", "''"));
                object objOob = (object)SqlAccess.ExecuteScalar(conn, System.Data.CommandType.Text, strSql);
                if (objOob != null)
                {
                    quotePrice = Tools.GetDblColumnValue(objOob);
                }

            }
            catch (SqlException)
            {
            }
            // Returns 0 when no row is found (ExecuteScalar gives null) or when a SqlException is
            // raised; otherwise it returns the converted flotQuotePrice.
            return quotePrice;
        }
    }
}
