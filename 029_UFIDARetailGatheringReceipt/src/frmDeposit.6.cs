/*
 * Runs the stored-value card recharge form: it reads card numbers either from a card reader polled
 * by a timer or from fast keyboard input buffered until the timer fires, checks each entry, and
 * collects one or more recharge rows into a grid and a parallel list. InitReadEquipment runs on
 * every activation and opens the reader. Deactivate and FormClosing close it and stop the timer.
 * btnAdd_Click first runs CheckInputInfo, then SetDataToModle, then adds the row, keeping grid
 * rows, lsRechargeDatas and the running totals in step. btnDelete_Click reverses those steps for
 * one row. ShowDisplay sends the current amounts to the customer display and the double screen.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    using System;
    using System.Collections;
    using System.Data;
    using UFIDA.Retail.Common;
    using System.Drawing;
    using System.Windows.Forms;
    using UFIDA.Retail.Components;
    using UFIDA.Retail.GatheringReceipt.business;
    using UFIDA.Retail.GatheringReceipt.Modle;
    using UFIDA.Retail.NPos;
    using UFIDA.Retail.ReadCardEquipment;
    using UFIDA.Retail.TouchKeys;
    using UFIDA.Retail.Utility;
    using UFIDA.Retail.WebServiceAgent;

    public partial class frmDeposit : Form
    {
        /// <summary>
        /// Runs on every Activated event, so it must be safe to repeat: it builds a new reader
        /// instance, removes the KeyPress handler before adding it again so the handler is never
        /// attached twice, and swallows any exception so a failing reader cannot stop the form from
        /// activating.
        /// </summary>
        public void InitReadEquipment()
        {
            try
            {
                cardcom = new ReadCardBaseFactory();
                Icardcom = cardcom.GetInstance();
                isopenReadEquipment = Icardcom.OpenEquipment();
                // A successfully opened reader starts the polling timer, and TimerTranFlag lets
                // the first tick perform a read.
                if (isopenReadEquipment)
                {
                    timer1.Enabled = true;
                    TimerTranFlag = true;
                }

                #region 通过充值方式监控充值,重新设置文本框为只读
                // In StoredCardMode "1" or "3" the card box is made read-only whenever the timer
                // is running. When the timer is not running, mode "3" still locks the box, while
                // mode "1" loads the read settings and turns on keyboard buffering through
                // OnlyWriteByInPutRate.
                if (Tools.GetStringSysPara("StoredCardMode") == "1" || Tools.GetStringSysPara("StoredCardMode") == "3")
                {
                    if (!timer1.Enabled)
                    {
                        if (Tools.GetStringSysPara("StoredCardMode") == "3")
                        {
                            txt_cardcode.TextBox.ReadOnly = true;
                        }
                        else if (Tools.GetStringSysPara("StoredCardMode") != "3")
                        {

                            businesOperate.GetReadConfig();
                            txt_cardcode.TextBox.BackColor = SystemColors.Control;
                            OnlyWriteByInPutRate = false;
                        }
                    }
                    else
                    {
                        txt_cardcode.TextBox.ReadOnly = true;
                    }
                    #endregion
                }
                // An empty context menu removes the right-click menu, so a card number cannot be
                // pasted in that way.
                txt_cardcode.TextBox.ContextMenu = new ContextMenu();   //卡号获得焦点时去掉右键
                txt_cardcode.TextBox.KeyPress -= new KeyPressEventHandler(TextBox_KeyPress);
                txt_cardcode.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
            }
            catch
            { }

        }

        /// <summary>
        /// In StoredCardMode "1", accepted characters are stored in pressTempString and kept out of
        /// the text box (Handled is true); ReadCardByEquipment later copies the whole buffer in at
        /// once. In other modes, characters that pass IsNumbOrChart are typed into the box normally
        /// and the rest are blocked.
        /// </summary>
        private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            e.Handled = false;
            if (Tools.GetStringSysPara("StoredCardMode") == "1")
            {
                // This runs before the character is appended, because StartTime clears the buffer
                // when it starts a new timing window.
                StartTime();
                if (e.KeyChar.ToString() == "\b")
                {
                    return;
                }

                // Enter passes through only after something has been buffered; with an empty
                // buffer it goes on to the character check below.
                if (e.KeyChar.ToString() == "\r" && pressTempString != "")
                {
                    return;
                }
                if (UFIDA.Retail.GatheringReceipt.business.BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    if (string.IsNullOrEmpty(pressTempString.Trim()))
                    {
                        pressTempString = e.KeyChar.ToString();
                    }
                    else
                    {
                        pressTempString = pressTempString + e.KeyChar.ToString();
                    }
                    e.Handled = true;
                }
                else
                {
                    e.Handled = true;
                }
            }
            else
            {
                if (e.KeyChar.ToString() == "\r" || e.KeyChar.ToString() == "\b")
                {
                    return;
                }
                if (!UFIDA.Retail.GatheringReceipt.business.BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    e.Handled = true;
                }
            }

        }

        /// <summary>
        /// Opens a buffering window on the first key press only. While the timer is already running
        /// it returns at once, so the keys of one swipe are not cleared halfway. The interval comes
        /// from businesOperate.TimeInterval.
        /// </summary>
        public void StartTime()
        {
            if (timer1.Enabled)
            {
                return;
            }
            pressTempString = "";
            timer1.Enabled = true;
            TimerTranFlag = true;
            timer1.Interval = businesOperate.TimeInterval;
        }

        /// <summary>
        /// TimerTranFlag is cleared before reading so that a tick arriving during the read cannot
        /// start a second read, for example while a message box is open. The reader branch sets the
        /// flag again, and StartTime sets it again for keyboard input. No read happens unless the
        /// card box has focus.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e)
        {
            try
            {
                if (TimerTranFlag && txt_cardcode.TextBox.Focused)
                {
                    TimerTranFlag = false;
                    ReadCardByEquipment();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }

        }

        /// <summary>
        /// Reader open: polls the reader for a card number. Reader not open: treats the buffered
        /// keystrokes as a swipe once the buffer reaches businesOperate.MaxReadLength. Either way,
        /// an accepted number is placed in the card box and CardTextLeaveMethod is called, with
        /// isRead recording which source supplied it.
        /// </summary>
        private void ReadCardByEquipment()
        {
            strSCID = "";

            if (isopenReadEquipment) //当打开读卡器时
            {
                if (Icardcom != null)        //如果打开设备成功
                {
                    DateTime timeStart = System.DateTime.Now;//获得当前时间
                    string cardnumber = "";
                    Tracer.WriteLine("充值开始读卡:");
                    Icardcom.GetStoredCardNum(ref strSCID, ref cardnumber);
                    Logger.WriteLine("strSCID:" + strSCID);

                    Tracer.WriteLine("充值结束读卡,卡号:" + cardnumber);

                    DateTime timeEnd = System.DateTime.Now;
                    if (cardnumber != "")
                    {
                        // A card that is still on the reader and matches the number already shown
                        // is ignored, so it is not looked up again on every tick.
                        if (cardnumber != txt_cardcode.TextBox.Text)
                        {
                            isRead = true;
                            cardMoney = Icardcom.GetStoredCardMoney();
                            Icardcom.Equipmentbeep(10);
                            txt_cardcode.TextBox.Text = cardnumber;
                            stringreadcard = cardnumber;
                            CardTextLeaveMethod();
                        }
                    }
                    else
                    {
                        // Minutes and seconds are subtracted separately. For example, a start of
                        // 12:30:10 and an end of 12:30:13 give a second difference of 3, which is
                        // over 2 and counts as a timeout.
                        int timeMinute = timeEnd.Minute - timeStart.Minute;
                        int timeSecond = timeEnd.Second - timeStart.Second;
                        if (timeSecond > 2 || timeMinute > 1)   //修改超时时间2秒钟
                        {
                            // After a timeout the reader is treated as closed, so later ticks use
                            // the keyboard-buffer branch. Answering Yes also stops polling.
                            isopenReadEquipment = false;
                            if (RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                            {
                                timer1.Enabled = false;
                            }
                        }
                    }

                }
                TimerTranFlag = true;
            }
            else//当没有打开读卡器的时候
            {
                if (!OnlyWriteByInPutRate)
                {
                    // Shorter buffers are dropped. Either way the buffer is cleared and the timer
                    // stops, so the next key press starts a new window.
                    if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= businesOperate.MaxReadLength)
                    {
                        txt_cardcode.TextBox.Text = pressTempString.Trim();
                        isRead = false;
                        CardTextLeaveMethod();

                    }
                    pressTempString = "";

                    timer1.Enabled = false;

                }

            }
        }

        /// <summary>
        /// Checks that the card now on the reader is the one shown in lab_cartnumber. This check
        /// runs only when the reader is open and offline stored-card use is allowed; in all other
        /// cases it returns true without reading.
        /// </summary>
        private bool CheckCard()
        {
            if (isopenReadEquipment && Icardcom != null && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
            {
                string SCID = string.Empty;
                string cardnumber = string.Empty;

                Icardcom.GetStoredCardNum(ref SCID, ref cardnumber);

                if (string.IsNullOrEmpty(cardnumber))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0048);
                    return false;
                }

                if (cardnumber != lab_cartnumber.Text.Trim())
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0049, lab_cartnumber.Text.Trim()));
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Writes money to the card on the reader and returns whether the write succeeded. It
        /// returns false when the reader is not open, or when the card cannot be written on the
        /// non-rollback path; that path shows no message for an unwritable card.
        /// </summary>
        private bool WriteCard(decimal money, bool IsRollBack)
        {
            bool WriteCard = false;
            string SCID = string.Empty;
            string cardnumber = string.Empty;

            if (isopenReadEquipment && Icardcom != null)
            {
                ///回滚启用离线充值写卡
                if (IsRollBack && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                {
                    // Polling is stopped during the rollback write so a tick cannot read the card
                    // at the same time; it is started again after the loop.
                    lock (timer1)
                    {
                        timer1.Enabled = false;
                    }

                    // The loop repeats after each message until a writable card whose number
                    // matches lab_cartnumber is present. It exits only after one write attempt on
                    // that card.
                    while (true)
                    {
                        if (Icardcom.CanWrite)
                        {
                            Icardcom.GetStoredCardNum(ref SCID, ref cardnumber);
                            if (cardnumber != lab_cartnumber.Text.Trim())
                            {
                                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0049, lab_cartnumber.Text.Trim()));
                                continue;
                            }
                            else if (Icardcom.SetStoredCardMoney(money) == false)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0050);
                                WriteCard = false;
                                break;
                            }
                            else
                            {
                                WriteCard = true;
                                break;
                            }
                        }
                        else
                        {
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0049, lab_cartnumber.Text.Trim()));
                        }
                    }

                    lock (timer1)
                    {
                        timer1.Enabled = true;
                    }
                }
                else if (Icardcom.CanWrite)
                {
                    if (Icardcom.SetStoredCardMoney(money) == false)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0050);
                        WriteCard = false;
                    }
                    else
                    {
                        WriteCard = true;
                    }
                }
            }
            return WriteCard;
        }

        /// <summary>
        /// Opens the cash drawer if the device manager returns one; any device error is ignored.
        /// </summary>
        public void OpenDrawer()
        {
            try
            {
                ICashDrawerControl pCashDrawer = DeviceManager.getCashDrawer();
                if (pCashDrawer != null) pCashDrawer.openDrawer();
            }
            catch { };
        }

        /// <summary>
        /// Closes the reader only if it was opened, and stops polling so no tick runs against a
        /// closed device.
        /// </summary>
        private void frmDeposit_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (Icardcom != null)      //关闭打开读卡器
            {
                try
                {
                    if (isopenReadEquipment)
                    {
                        Icardcom.CloseAllEuipment();
                    }
                }
                catch
                { }
            }
            timer1.Enabled = false;

        }

        /// <summary>
        /// Paired with Deactivate: the reader is closed whenever the form loses activation and
        /// reopened here when it regains it.
        /// </summary>
        private void frmDeposit_Activated(object sender, EventArgs e)
        {
            InitReadEquipment();
        }

        private void frmDeposit_Deactivate(object sender, EventArgs e)
        {
            if (Icardcom != null)      //关闭打开读卡器
            {
                try
                {
                    if (isopenReadEquipment)
                    {
                        Icardcom.CloseAllEuipment();
                    }
                }
                catch
                { }
            }
            timer1.Enabled = false;
        }

        /// <summary>
        /// 显示副屏
        /// </summary>
        /// <param name="state"></param>
        private void ShowDisplay(int state)
        {
            // The line display is fetched once and reused; it may stay null, which is why each use
            // below checks it.
            if (disPlayControl == null)
            {
                disPlayControl = DeviceManager.getLineDisplayExt();        //客户显示屏
            }

            //卡充值
            if (state != 2)
            {
                Hashtable htDisplay = new Hashtable();

                //不再做重复显示
                string strText = txtRechargeAmount.TextBox.Text.Trim() + lblBeforBalanceMoney.Text.Trim() + lblBalanceSum.Text.Trim();
                // The key joins the recharge amount, balance-before and balance-sum texts. If they
                // match what was last shown, nothing is sent again.
                if (strText.Equals(isExistShow))
                {
                    return;
                }
                isExistShow = strText;

                // A single recharge shows details for one card. After rows have been added, the
                // totals from the summary labels are shown instead.
                if (rechargeOperator == OperateType.SingleRecharge)
                {
                    htDisplay.Add("Cardcode", cardcode);
                    htDisplay.Add("DisposeAfterBalance", lblBalanceSum.Text.Trim());
                    htDisplay.Add("DisposeMoney", txtRechargeAmount.TextBox.Text.Trim());
                    htDisplay.Add("DisposeBeforBalance", lblBeforBalanceMoney.Text.Trim());
                }
                else
                {
                    htDisplay.Add("DisposeBalanceMoney", lblSettlementAmount.Text.Trim());
                    htDisplay.Add("DisposeMoney", lblRechargeAmount.Text.Trim());
                }
                if (disPlayControl != null)
                {
                    disPlayControl.DisplayFormatedText(htDisplay, state);
                }
                Tools.DisplayDoubleScreen(htDisplay);
            }
            else//结算
            {
                // State 2 sends null to both displays.
                if (disPlayControl != null)
                {
                    disPlayControl.DisplayFormatedText(null, 2);
                }
                Tools.DisplayDoubleScreen(null);
            }
        }

        private void frmDeposit_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// The POS reference is usable only while the item is being sold, and its lookup is limited
        /// to the current item. EscapeSql is applied so a quote in the item ID cannot break the
        /// condition text.
        /// </summary>
        private void chk_IsSell_CheckedChanged(object sender, EventArgs e)
        {
            refPos.Enabled = (sender as CheckBox).Checked;
            refPos.ParentCondition = "fchrItemID='" + EscapeSql(fchrItemID) + "'";

        }

        /// <summary>
        /// Doubles every single quote so the value can be placed inside a quoted SQL literal; for
        /// example a'b becomes a''b. Null becomes an empty string.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Saves the chosen POS name, ID and number in fields; CheckInputInfo passes strPosID to
        /// the stock check. The local refPos here hides the field of the same name.
        /// </summary>
        private void refPos_FillControl(object sender, gerenalEventAgrs e)
        {

            RefControl refPos = sender as RefControl;
            this.strPosName = refPos.RefName;
            this.strPosID = refPos.RefID;
            this.strPosNo = refPos.RefNo;
        }



        private void frmDeposit_Shown(object sender, EventArgs e)
        {
            // Disabling the IME on the card box lets typed card characters reach KeyPress one by
            // one instead of going through composition.
            txt_cardcode.TextBox.ImeMode = ImeMode.Disable;
        }
        #region 对过来充值操作的赠品的添加及操作
        /// <summary>
        /// Sets the amount used to calculate gifts, then opens the gift dialog. In single-recharge
        /// mode the amount comes from the settlement box; after rows have been added it is the
        /// accumulated recharge total. The dialog is created once and reused, and is discarded when
        /// no promotion applies.
        /// </summary>
        private void btnLargess_Click(object sender, EventArgs e)
        {
            if (this.rechargeOperator == OperateType.SingleRecharge)
            {
                dcmPromoAmountTotal = Convert.ToDecimal(UFIDA.Retail.Common.Tools.GetDblColumnValue(txtSettlementAmount.ControlValue));
            }
            else
            {
                dcmPromoAmountTotal = dcmRechargeAmountTotal;
            }
            //显示赠品, 是否存在优惠活动
            if (bHasPromo)
            {
                string strSettlementWay = "";
                string strPromoPlanString = "";
                GetDepositPromo(ref strSettlementWay, ref strPromoPlanString);
                if (strSettlementWay == "")
                {
                    RetailMessageBox.ShowWarning("当前没有可赠送的赠品！");
                    formLargess = null;
                    return;
                }
            }
            if (formLargess == null)
            {
                formLargess = new frmMain(this,"单据_充值赠品_W");
                formLargess.StartPosition = FormStartPosition.CenterScreen;
                formLargess.KeyPress += new KeyPressEventHandler(formLargess_KeyPress);
                // KeyPreview lets the dialog see Esc before its child controls do, so
                // formLargess_KeyPress can close it.
                formLargess.KeyPreview = true;
            }
            formLargess.ShowDialog();
        }

        private void formLargess_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar == '\x001b')
            {
                this.formLargess.Close();
            }
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            if (!CheckInputInfo())
            {
                return;
            }
            // lastvipConsumerID holds the member of the rows already added, or the asterisk marker
            // when those cards had no member. A card with a different member is rejected, but two
            // cards that both lack a member are allowed together.
            if (!string.IsNullOrEmpty(lastvipConsumerID) && lastvipConsumerID != vipConsumerID)
            {
                if (lastvipConsumerID != "**********" || !string.IsNullOrEmpty(vipConsumerID))
                {
                    RetailMessageBox.ShowWarning("每次充值只能选择相同会员的储值卡！");
                    this.txt_cardcode.TextBox.Focus();
                    return;
                }
            }
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                lastvipConsumerID = "**********";
            }
            else
            {
                lastvipConsumerID = vipConsumerID;
            }
            foreach (DataGridViewRow row in dgDetail.Rows)
            {
                if (Tools.GetStringColumnValue(row.Cells["storedCardCode"].Value) == this.txt_cardcode.TextBox.Text.Trim())
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0219);
                    this.txt_cardcode.TextBox.Focus();
                    return;
                }
            }
            // btnAdd_Click refuses negative recharge amounts even though CheckInputInfo contains
            // rules for them.
            if (Convert.ToDecimal(txtRechargeAmount.ControlValue) < 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0223);
                txtRechargeAmount.TextBox.Focus();
                return;
            }
            // The first add switches from the single-recharge layout to the multi-row layout: it
            // resets the list and totals, rebuilds the summary labels as two rows, shows the grid
            // and enlarges the form. After this, rechargeOperator is MultiRecharge, so this block
            // runs only once.
            if (rechargeOperator == OperateType.SingleRecharge)
            {
                lsRechargeDatas.Clear();
                dcmRechargeAmountTotal = 0;
                dcmSettlementAmountTotal = 0;
                vipGivePoint = 0;
                this.tableLayoutPanel1.Controls.Clear();
                this.tableLayoutPanel1.Controls.Add(this.label2, 0, 0);
                this.tableLayoutPanel1.Controls.Add(this.lblRechargeAmount, 1, 0);
                this.tableLayoutPanel1.Controls.Add(this.lblSettlement, 0, 1);
                this.tableLayoutPanel1.Controls.Add(this.lblSettlementAmount, 1, 1);
                this.tableLayoutPanel1.RowCount = 2;
                this.tableLayoutPanel1.Height = 80;
                dgDetail.Visible = true;
                dgDetail.Height = 200;
                panel1.Height = 280;
                this.Height = 640;
            }

            // SetDataToModle divides by the recharge amount; CheckInputInfo has already rejected
            // zero, so that division is safe here.
            CardRechargeInfo cri = SetDataToModle();
            string[] strTemp ={ cri.ItemID,
                                cri.CardCode, 
                                Tools.GetStringColumnValue(cri.RechargeAmount),
                                Tools.GetStringColumnValue(cri.Blanace), 
                                Tools.GetStringColumnValue(cri.SettlementAmount), 
                                Tools.GetStringColumnValue(cri.SetGivePoint), 
                                cri.EmployeeID, 
                                cri.EmployeeName, 
                                cri.IsSell.ToString(), 
                                cri.PosID == String.Empty ? "NULL" : refPos.ControlValue, 
                                cri.PosName };
            // The list and the grid are added to together, so row N in the grid is model N in
            // lsRechargeDatas; btnDelete_Click depends on this.
            lsRechargeDatas.Add(cri);
            dgDetail.Rows.Add(strTemp);
            dgDetail.FirstDisplayedScrollingRowIndex = dgDetail.Rows.Count - 1;
            dgDetail.ClearSelection();
            // The totals are read from the input boxes before ClearValue1 empties them.
            dcmRechargeAmountTotal += Convert.ToDecimal(Tools.GetDblColumnValue(txtRechargeAmount.ControlValue));
            dcmSettlementAmountTotal += Convert.ToDecimal(Tools.GetDblColumnValue(txtSettlementAmount.ControlValue));
            vipGivePoint += Convert.ToDecimal(Tools.GetDblColumnValue(txtGivePoint.ControlValue));
            rechargeOperator = OperateType.MultiRecharge;
            lblRechargeAmount.Text = dcmRechargeAmountTotal.ToString(SysPara.FormatMoney());
            lblSettlementAmount.Text = dcmSettlementAmountTotal.ToString(SysPara.FormatMoney());
            ShowDisplay(5);
            if (bHasPromo)
            {
                checkzp();
            }
            ClearValue1();

            try
            {
                // The handlers are detached while the boxes are cleared so that clearing does not
                // trigger a card lookup or amount recalculation. The finally block reattaches them
                // even if clearing throws.
                this.txt_cardcode.TextBox.Leave -= new EventHandler(TextBox_Leave);
                this.txt_cardcode.TextBox.TextChanged -= new EventHandler(txt_cardcode_TextChanged);
                this.txtRechargeAmount.TextBox.TextChanged -= new EventHandler(txtRechargeAmount_TextChanged);
                this.txtSettlementAmount.TextBox.TextChanged -= new EventHandler(txtSettlementAmount_TextChanged);
                txt_cardcode.TextBox.Text = "";
                txtVip.TextBox.Text = "";
            }
            finally
            {
                this.txt_cardcode.TextBox.Leave += new EventHandler(TextBox_Leave);
                this.txt_cardcode.TextBox.TextChanged += new EventHandler(txt_cardcode_TextChanged);
                this.txtRechargeAmount.TextBox.TextChanged += new EventHandler(txtRechargeAmount_TextChanged);
                this.txtSettlementAmount.TextBox.TextChanged += new EventHandler(txtSettlementAmount_TextChanged);
            }
            this.txt_cardcode.TextBox.Focus();
        }



        /// <summary>
        /// Removes the selected row after confirmation. It subtracts the row's settlement, recharge
        /// and points from the totals, and its balance-before and recharge amount from the balance
        /// labels. When the grid becomes empty, the form is reset and the member lock is released.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            if (dgDetail.CurrentRow != null)
            {
                dgDetail.CurrentRow.Selected = true;
                if (DialogResult.Yes == RetailMessageBox.ShowQuestion(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0222, MessageBoxDefaultButton.Button2))
                {
                    dcmSettlementAmountTotal -= Convert.ToDecimal(dgDetail.CurrentRow.Cells["settlementAmount"].Value);
                    dcmRechargeAmountTotal -= Convert.ToDecimal(dgDetail.CurrentRow.Cells["rechargeMoney"].Value);
                    vipGivePoint -= Convert.ToDecimal(dgDetail.CurrentRow.Cells["setGivePoint"].Value);
                    decimal beforBalance = Convert.ToDecimal(lblBeforBalanceMoney.Text) - Convert.ToDecimal(dgDetail.CurrentRow.Cells["beforeBalanceMoney"].Value);
                    lblBeforBalanceMoney.Text = beforBalance.ToString(SysPara.FormatMoney());
                    decimal sumBalance = Convert.ToDecimal(lblBalanceSum.Text) - Convert.ToDecimal(dgDetail.CurrentRow.Cells["rechargeMoney"].Value);
                    lblBalanceSum.Text = sumBalance.ToString(SysPara.FormatMoney());
                    lblRechargeAmount.Text = dcmRechargeAmountTotal.ToString(SysPara.FormatMoney());
                    lblSettlementAmount.Text = dcmSettlementAmountTotal.ToString(SysPara.FormatMoney());
                    // The list entry is removed first, while CurrentRow.Index still points at the
                    // row being deleted; removing the grid row changes CurrentRow.
                    lsRechargeDatas.RemoveAt(dgDetail.CurrentRow.Index);
                    dgDetail.Rows.RemoveAt(dgDetail.CurrentRow.Index);
                    if (bHasPromo)
                    {
                        checkzp();
                    }
                    dgDetail.Focus();

                    if (dgDetail.Rows.Count == 0)
                    {
                        InitForm();
                        ClearValue();
                        lastvipConsumerID = "";
                    }
                }
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0221);
            }

            dgDetail.Select();

        }

        #endregion

        #region 按行备注

        /// <summary>
        /// Draws a 1-based row number in each row header, right-aligned, with a 4-pixel margin
        /// taken off the header width.
        /// </summary>
        private void dgDetail_RowPostPaint(object sender, DataGridViewRowPostPaintEventArgs e)
        {
            Rectangle rectangle = new Rectangle(e.RowBounds.Location.X, e.RowBounds.Location.Y, dgDetail.RowHeadersWidth - 4, e.RowBounds.Height);

            TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString(), dgDetail.RowHeadersDefaultCellStyle.Font, rectangle, dgDetail.RowHeadersDefaultCellStyle.ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Right);
        }
        #endregion

        /// <summary>
        /// Builds one recharge row from the input boxes. POS fields are filled only when the item
        /// is sold. Setting bHasSell records that at least one row involves a sale.
        /// </summary>
        private CardRechargeInfo SetDataToModle()
        {

            //添加优惠折扣

            decimal dcmRechargeAmountValue = 0;

            decimal dcmSettlementAmountValue = 0;

            decimal dcmRechargeDisAmount = 0;

            dcmRechargeAmountValue = Convert.ToDecimal(this.txtRechargeAmount.ControlValue);

            dcmSettlementAmountValue = Convert.ToDecimal(this.txtSettlementAmount.ControlValue);

            // This works out to recharge minus settlement: 100 recharged with 90 settled gives 100
            // × (10 / 100) = 10 as the discount.
            dcmRechargeDisAmount = dcmRechargeAmountValue * ((dcmRechargeAmountValue - dcmSettlementAmountValue) / dcmRechargeAmountValue);

            CardRechargeInfo cri = new CardRechargeInfo();
            cri.ItemID = this.fchrItemID;
            cri.CardCode = this.txt_cardcode.TextBox.Text.Trim();
            cri.RechargeAmount = Convert.ToDecimal(this.txtRechargeAmount.ControlValue);
            cri.Blanace = Convert.ToDecimal(this.txtBalance.ControlValue);
            cri.SettlementAmount = Convert.ToDecimal(this.txtSettlementAmount.ControlValue);
            cri.SetGivePoint = Convert.ToDecimal(this.txtGivePoint.ControlValue);
            cri.EmployeeID = this.refEmployee.RefID;
            cri.EmployeeName = this.refEmployee.RefName;
            cri.IsSell = this.chk_IsSell.Checked;
            cri.PosID = this.chk_IsSell.Checked ? refPos.ControlValue : "";
            cri.PosName = this.chk_IsSell.Checked ? refPos.RefName : "";
            cri.Memo = txtComment.ControlValue;
            cri.RechargeDisMoney = dcmRechargeDisAmount;
            cri.IsSN = fbitSerialNo;
            if (cri.IsSell)
            {
                bHasSell = true;
            }
            return cri;
        }

        /// <summary>
        /// Runs in order and stops at the first failing rule, focusing the box concerned. A card
        /// must have been looked up successfully and left unchanged since. An employee other than
        /// "未知" must be chosen. Stock is checked for sold items. Amounts must be non-zero with
        /// matching signs, and refunds must be covered by the balance. Operator limits apply only
        /// when there is no promotion. A POS is required when the POS parameters demand it.
        /// </summary>
        private bool CheckInputInfo()
        {
            if (!isok || cardcode != txt_cardcode.TextBox.Text.Trim())
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0156);
                this.txt_cardcode.TextBox.Focus();
                return false;
            }

            //营业员检验
            string employeeValue = this.refEmployee.ControlValue;
            if (string.IsNullOrEmpty(employeeValue) || employeeValue == "未知")
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0161);
                return false;
            }

            UFIDA.Retail.GatheringReceipt.business.BusinesOperate businesOperater = new UFIDA.Retail.GatheringReceipt.business.BusinesOperate();


            #region 判断商品又SN时不检查库存，根据参数 IsCheckItemStocks 确定是否需要检查库存
            // The item query runs only when the item is sold, GetItemStocksQuantity returns false
            // and IsCheckItemStocks is "0". A matching item whose ftinItemModel is not 2 blocks
            // the row.
            if (chk_IsSell.Checked && !businesOperater.GetItemStocksQuantity(fchrItemID, strPosID) && Tools.GetStringSysPara("IsCheckItemStocks") == "0")
            {

                string strSql = "select 1 from Item where fchrItemID ='" + EscapeSql(fchrItemID) + "' and ftinItemModel <> 2 ";

                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

                if (dt != null && dt.Rows.Count > 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0162);
                    return false;

                }

            }
            #endregion

            decimal dcmRechargeAmountValue = Convert.ToDecimal(Tools.GetDblColumnValue(this.txtRechargeAmount.ControlValue));
            decimal dcmSettlementAmountValue = Convert.ToDecimal(Tools.GetDblColumnValue(this.txtSettlementAmount.ControlValue));

            if (dcmRechargeAmountValue == 0 || dcmSettlementAmountValue == 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0157);
                txtRechargeAmount.TextBox.Focus();
                return false;
            }

            if ((dcmRechargeAmountValue < 0 && dcmSettlementAmountValue > 0) ||
                (dcmRechargeAmountValue > 0 && dcmSettlementAmountValue < 0))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0158);
                txtRechargeAmount.TextBox.Focus();
                return false;
            }

            // A negative amount is a refund. It may not be larger than the card balance. A
            // settlement larger than the balance minus dcmRechargeDisAmountTotal needs
            // confirmation: with balance 200, discount total 20 and settlement -190, 190 > 180
            // triggers the question, and No sets settlement to -180.
            if (dcmRechargeAmountValue < 0)
            {
                decimal decNowBalance = Convert.ToDecimal(this.txtBalance.ControlValue);
                //储值卡余额+退款金额>0;
                if (Math.Abs(dcmRechargeAmountValue) > decNowBalance)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0159);
                    txtRechargeAmount.TextBox.Focus();
                    return false;
                }
                if (Math.Abs(dcmSettlementAmountValue) > (Convert.ToDecimal(txtBalance.TextBox.Text) - dcmRechargeDisAmountTotal))
                {
                    DialogResult result = RetailMessageBox.ShowQuestion(this, "当前储值卡充值时享受了充值折扣，继续则退款金额将大于实际结算剩余金额:" +
                           Convert.ToString((Convert.ToDecimal(txtBalance.TextBox.Text) - dcmRechargeDisAmountTotal)) + "。是否继续？", MessageBoxDefaultButton.Button1);
                    if (result == DialogResult.No)
                    {
                        txtSettlementAmount.TextBox.Focus();
                        txtSettlementAmount.TextBox.Text = Convert.ToString((Convert.ToDecimal(txtBalance.TextBox.Text) - dcmRechargeDisAmountTotal) * (-1));
                        return false;
                    }
                }
            }

            //如果使用充值赠品，则此处的检验不再使用
            if (!bHasPromo)
            {
                //储，提款规则限制
                string strSql = "SELECT flotDepositDM, flotDepositUM,flotCardDiscountDM,flotCardDiscountUM FROM Operator WITH(NOLOCK) WHERE fchrID='" + EscapeSql(Tools.GetStringSysPara("OperatorID")) + "'";

                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Each operator limit is checked only when its column is not DBNull; a null
                    // column means no bound.
                    if (dt.Rows[0]["flotDepositDM"] != DBNull.Value)
                    {
                        if (dcmRechargeAmountValue < (Tools.ConvertToDecimal(Tools.GetStringColumnValue(dt.Rows[0]["flotDepositDM"]), 0)))
                        {
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0236, Tools.FormatText(Tools.GetStringColumnValue(dt.Rows[0]["flotDepositDM"]), "M")));
                            txtRechargeAmount.TextBox.Focus();
                            return false;
                        }
                    }

                    if (dt.Rows[0]["flotDepositUM"] != DBNull.Value)
                    {
                        if (dcmRechargeAmountValue > (Tools.ConvertToDecimal(Tools.GetStringColumnValue(dt.Rows[0]["flotDepositUM"]), 0)))
                        {
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0237, Tools.FormatText(Tools.GetStringColumnValue(dt.Rows[0]["flotDepositUM"]), "M")));
                            txtRechargeAmount.TextBox.Focus();
                            return false;
                        }
                    }
                    // The discount rate is the settlement divided by the recharge, as a percentage
                    // rounded to 2 places; for example 95 settled on 100 gives 95.00. It is
                    // compared with bounds rounded the same way.
                    decimal decDisCount = Math.Round((dcmSettlementAmountValue / dcmRechargeAmountValue) * 100, 2);
                    if (dt.Rows[0]["flotCardDiscountDM"] != DBNull.Value)
                    {

                        decimal decCardDiscountDM = Math.Round(Tools.ConvertToDecimal(Tools.GetStringColumnValue(dt.Rows[0]["flotCardDiscountDM"]), 0), 2);
                        if (decDisCount < decCardDiscountDM)
                        {

                            RetailMessageBox.ShowExclamation(string.Format("实际折扣率低于充值折扣率下限{0}", decCardDiscountDM));
                            txtRechargeAmount.TextBox.Focus();
                            return false;
                        }
                    }
                    if (dt.Rows[0]["flotCardDiscountUM"] != DBNull.Value)
                    {
                        decimal decCardDiscountUM = Math.Round(Tools.ConvertToDecimal(Tools.GetStringColumnValue(dt.Rows[0]["flotCardDiscountUM"]), 0), 2);
                        if (decDisCount > decCardDiscountUM)
                        {
                            RetailMessageBox.ShowExclamation(string.Format("实际折扣率高于充值折扣率上限{0}", decCardDiscountUM));
                            txtRechargeAmount.TextBox.Focus();
                            return false;
                        }
                    }
                }
            }

            // A POS is required only when POS management and row-level POS input are both on, the
            // POS reference is enabled (the item is sold) and no POS has been chosen.
            if (Tools.GetBoolSysPara("IsPosManage") && Tools.GetBoolSysPara("PosMustInputOnVoucherRow") && refPos.Enabled && string.IsNullOrEmpty(this.refPos.RefID))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0160);
                refPos.Select();
                refPos.TextBox.Focus();
                return false;
            }
            return true;

        }

        private void CustomApplyUIText()
        {

        }
    }
}
