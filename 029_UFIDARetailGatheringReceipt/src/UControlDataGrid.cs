/*
 * Extends the grid used to enter payment rows on the gathering forms, where each row is a settle
 * method and its amount sits in the flotMoney column. Keyboard handling is the core. The plus key
 * either fills the current row with what the owed amount still lacks, or passes gift-token and
 * stored-card rows to their own operators on the owning FormPay. Return and the arrow keys turn a
 * blank amount into 0 before moving. OweMoney, set from outside, drives those fills, and
 * GetLeftSumMoney supplies the total already placed in the other rows. Gift-token apportioning and
 * reset work on the bound DataTable and its ExtendedProperties, so DataSource must be a DataTable.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Data;
using System.Runtime.InteropServices;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 使用IMM设置datagridview控件输入法状态的示例
    /// </summary>
    public class UControlDataGrid : DataGridView
    {

        #region 引入的dll方法

        /// <summary>
        /// Windows Input Method Manager entry points, used by OnEditingControlShowing to move an
        /// open IME out of full-width input when a cell editor appears.
        /// </summary>
        [DllImport("imm32.dll", CharSet = CharSet.Auto)]
        static extern IntPtr ImmGetContext(IntPtr hwnd); // get the input language context
        [DllImport("imm32.dll", CharSet = CharSet.Auto)]
        static extern bool ImmGetOpenStatus(IntPtr himc); // get the open close status
        [DllImport("imm32.dll", CharSet = CharSet.Auto)]
        static extern bool ImmSetOpenStatus(IntPtr himc, bool b); // set the open close status
        [DllImport("imm32.dll", CharSet = CharSet.Auto)]
        static extern bool ImmGetConversionStatus(IntPtr himc, ref int lpdw, ref int lpdw2); // get conversion status
        [DllImport("imm32.dll", CharSet = CharSet.Auto)]
        public static extern int ImmSetConversionStatus(IntPtr himc, int dw1, int dw2); // set conversion status
        // for half/full width

        [DllImport("imm32.dll", CharSet = CharSet.Auto)]
        static extern int ImmSimulateHotKey(IntPtr himc, int lngHotKey); // simulate Hot key press to switch ch/eng
        /// <summary>
        /// Bit in the IME conversion mode that is tested to tell whether full-width input is on.
        /// </summary>
        private const int IME_CMODE_FULLSHARP = 8; // used to set chinese/engish mode
        private const int IME_CHOTKEY_SHAPE_TOGGLE = 17; // simulate Ctrl + Space

        #endregion

        /// <summary>
        /// Starts true, so the first Tab is let through by ProcessCmdKey. The Tab branch clears it,
        /// and Return on the last row's amount or quantity cell sets it again.
        /// </summary>
        private bool mAllowTab = true;
        private bool mAllowPlus = true;

        public UControlDataGrid()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs each time a cell editor appears. If the grid's IME is open and its status can be
        /// read, it sends the shape toggle hot key when the full-width bit is set, then writes a
        /// conversion mode of 0 and keeps the sentence mode it read. Example: a read mode of 9
        /// gives 9 &amp; 8 = 8 &gt; 0, so the toggle is sent before the mode becomes 0.
        /// </summary>
        protected override void OnEditingControlShowing(DataGridViewEditingControlShowingEventArgs e)
        {
            base.OnEditingControlShowing(e);
            // The context is taken from the grid's own window handle, not from the editing
            // control's.
            IntPtr hIMC = ImmGetContext(this.Handle);
            if (ImmGetOpenStatus(hIMC))
            {
                int iMode = 0;
                int iSentence = 0;
                bool bSuccess = ImmGetConversionStatus(hIMC, ref iMode, ref iSentence);
                if (bSuccess)
                {
                    if ((iMode & IME_CMODE_FULLSHARP) > 0)
                    {
                        // near chinese/eng mode by ctrl + space
                        ImmSimulateHotKey(this.Handle, IME_CHOTKEY_SHAPE_TOGGLE);
                    }
                    // This runs even when the full-width bit was clear, so every successful status
                    // read ends with all conversion flags cleared.
                    ImmSetConversionStatus(hIMC, 0, iSentence);
                }
            }
        }

        /// <summary>
        /// Hands a Tab, once the Return is done, to the control that had the Return, as a typed Tab
        /// goes. SendKeys types into the active window, which Mono finds only through a window
        /// manager or the X input focus; with neither (a bare X display) its Tab was lost.
        /// </summary>
        private void SendTab(IntPtr target)
        {
            // Falls back to the grid when the handle does not belong to a managed control, such as
            // a window already destroyed by the time the posted call runs.
            Control control = Control.FromHandle(target) ?? this;
            // PreProcessMessage sends the key through ProcessCmdKey and dialog-key handling, the
            // path a typed Tab takes. There it meets AllowTab, which the Return handler set to
            // true just before posting this call.
            Message tab = Message.Create(control.Handle, 0x0100, (IntPtr)Keys.Tab, IntPtr.Zero); // WM_KEYDOWN
            control.PreProcessMessage(ref tab);
        }

        /// <summary>
        /// 用方向键盘移动光标
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="keyData"></param>
        /// <returns></returns>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // With no current cell, none of the column rules apply, and several branches below
            // read CurrentCell and CurrentRow, so the key goes straight to the base grid.
            if (this.CurrentCell == null)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }

            // Keys.Add is the keypad plus, and Shift with Oemplus is the plus on the main
            // keyboard. The key is consumed in the gift-token, stored-card and flotMoney cases. In
            // any other column it falls through to the checks below.
            if (keyData == Keys.Add || keyData == (Keys.Shift | Keys.Oemplus)) // 收款平
            {
                bool isGiftToken = Tools.GetBoolColumnValue(this.CurrentRow.Cells["fbitIsGiftToken"].Value);
                // Sum of flotMoney over every row except the current one, compared with OweMoney
                // in the branches below.
                double leftMoney = GetLeftSumMoney();

                // The gift-token and stored-card branches call into this form, so they need the
                // grid to sit on a FormPay or FormOWEPay.
                FormPay savingFormPay = this.FindForm() as FormPay;
                string retailVouchID = string.Empty;

                // For a FormOWEPay the voucher ID is read through that type rather than through
                // FormPay.
                if (savingFormPay is FormOWEPay)
                {
                    retailVouchID = (savingFormPay as FormOWEPay).RetailVouchID;
                }
                else
                {
                    retailVouchID = savingFormPay.RetailVouchID;
                }

                // Gift-token rows: each refusal shows a resource message and returns true, so the
                // plus key is consumed whether or not the token is reclaimed.
                if (isGiftToken) //赠品代金券
                {
                    if (string.IsNullOrEmpty(retailVouchID)) //卡类收付款 与赠品代金券互斥
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                        return true;
                    }

                    if (savingFormPay.IsSavingCardMath) //卡类收付款 与赠品代金券互斥
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0100);
                        return true;
                    }
                    
                    // When no gift-token item is recorded yet and the other rows already cover the
                    // owed amount by absolute value, every amount and the stored-card form are
                    // cleared first. Example: OweMoney 100 with 100 in other rows gives 100 >=
                    // 100, so they are cleared. This runs before the permission check below, so
                    // clearing happens even if that check then refuses.
                    if (!savingFormPay.IsExistGiftTokeyItem && Math.Abs(leftMoney) >= Math.Abs(this.OweMoney))
                    {
                        this.ClearAllMoney();
                        savingFormPay.ObjSavingCardForm.Clear();
                    }

                    if (savingFormPay.isAllowGiftToken == 0)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                        return true;
                    }

                    // GiftTokenOperate gets the form plus the current row index and the flotMoney
                    // column index. FormOWEPay uses the owed-payment variant.
                    GiftTokenOperate giftTokenOpe = new GiftTokenOperate();
                    giftTokenOpe.FormPay = savingFormPay;
                    if (savingFormPay is FormOWEPay)
                    {
                        giftTokenOpe.ReclaimGiftTokenForOwe(this.CurrentCell.RowIndex, this.Columns["flotMoney"].Index);
                    }
                    else
                    {
                        giftTokenOpe.ReclaimGiftToken(this.CurrentCell.RowIndex, this.Columns["flotMoney"].Index);
                    }

                    return true;
                }

                //卡类
                bool isStoredCard = Tools.GetBoolColumnValue(this.CurrentRow.Cells["fbitIsStoredCard"].Value);
                // Stored-card rows follow the same pattern: refusals show a message, and every
                // path returns true.
                if (isStoredCard)
                {
                    if (string.IsNullOrEmpty(retailVouchID)) //卡类收付款 与赠品代金券互斥
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                        return true;
                    }

                    // When IsSavingCardMath is set, only message 0102 is shown. No operator runs,
                    // and the key is still consumed.
                    if (savingFormPay.IsSavingCardMath) //卡类收付款 与赠品代金券互斥
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0102);
                    }
                    else
                    {
                        if (savingFormPay.isAllowStoreCard == 0)
                        {
                            RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0103);
                            return true;
                        }
                        // SellMoney is taken from the form, through FormOWEPay when it is one. The
                        // form is then assigned, and ReclaimSavingCard is called with the current
                        // row index and the flotMoney column index.
                        SavingCardPayOperator SavingCardPayOpe = new SavingCardPayOperator();
                        if (savingFormPay is FormOWEPay)
                        {
                            SavingCardPayOpe.SellMoney = (savingFormPay as FormOWEPay).SetStordCardSellMoney();
                        }
                        else
                        {
                            SavingCardPayOpe.SellMoney = savingFormPay.SetStordCardSellMoney();
                        }
                        SavingCardPayOpe.FormPay = savingFormPay;
                        SavingCardPayOpe.ReclaimSavingCard(this.CurrentCell.RowIndex, this.Columns["flotMoney"].Index);
                    }
                    return true;
                }

                // In any other row, the current amount is filled with what is still owed. EndEdit
                // first commits what was typed. After the value is set, the BeginEdit, EndEdit,
                // BeginEdit sequence leaves the cell in edit mode, showing the new value with its
                // text selected.
                if (this.Columns[this.CurrentCell.ColumnIndex].Name == "flotMoney")
                {
                    //结束编辑状态
                    EndEdit();

                    // If the other rows already reach the owed amount by absolute value, all rows
                    // are zeroed and this row takes the whole OweMoney. Otherwise it takes the
                    // remainder. Example: OweMoney 100 with 30 elsewhere sets 70. With 120
                    // elsewhere, every row is cleared and this one gets 100.
                    if (Math.Abs(leftMoney) >= Math.Abs(this.OweMoney))
                    {
                        this.ClearAllMoney();
                        if (savingFormPay != null)
                        {
                            savingFormPay.ObjSavingCardForm.Clear();
                        }
                        CurrentCell.Value = OweMoney;
                    }
                    else
                    {
                        CurrentCell.Value = this.OweMoney - leftMoney;
                    }

                    //设置当前状态为编辑状态
                    BeginEdit(true);

                    //设置当前状态为读状态
                    EndEdit();

                    //设置当前状态为编辑状态
                    BeginEdit(true);
                    return true;
                }
            }

            // Navigation and editing keys. Only a flotMoney cell whose editor text is blank is
            // handled here; every other case goes to the base grid.
            if (keyData == Keys.Left || keyData == Keys.Down || keyData == Keys.Right ||
                   keyData == Keys.Up || keyData == Keys.Home || keyData == Keys.End ||
                   keyData == Keys.Back || keyData == Keys.Delete || keyData == Keys.Escape)
            {
                if (this.CurrentCell != null
                    && this.Columns[this.CurrentCell.ColumnIndex].Name == "flotMoney"
                    && this.CurrentCell.EditedFormattedValue.ToString().Trim().Length == 0)
                {
                    // SendKeys queues the keystrokes to the active window, so they arrive after
                    // this call returns and pass through this method again. The 0 is a digit, and
                    // the move then finds a non-blank cell.
                    switch (keyData)
                    {
                        case Keys.Up:
                            System.Windows.Forms.SendKeys.Send("0{UP}");
                            break;
                        case Keys.Left:
                            System.Windows.Forms.SendKeys.Send("0{LEFT}");
                            break;
                        // Right, Down, Home, End, Back, Delete and Escape all become 0 followed by
                        // Down.
                        default:
                            System.Windows.Forms.SendKeys.Send("0{DOWN}");
                            break;
                    }
                    return true;
                }

                return base.ProcessCmdKey(ref msg, keyData);
            }

            // Tab is passed here only while AllowTab is true, and this switches it off, so a
            // following Tab falls to the checks further down.
            if (this.AllowTab && keyData == Keys.Tab)
            {
                this.AllowTab = false;
                return base.ProcessCmdKey(ref msg, keyData);
            }
            // Return has four outcomes. A blank amount becomes 0 and moves down. On the last row's
            // flotMoney, or its flotQuantity when that column exists, a Tab is posted to leave the
            // cell. In any other non-amount column the cursor moves right. A filled amount cell in
            // an earlier row is left to the base grid.
            if (keyData == Keys.Return)
            {
                if (this.Columns[this.CurrentCell.ColumnIndex].Name == "flotMoney"
                    && this.CurrentCell.EditedFormattedValue.ToString().Trim().Length == 0)
                {
                    System.Windows.Forms.SendKeys.Send("0{DOWN}");
                    return true;
                }

                // Compares the current cell with the last row's amount cell. RowCount is at least
                // 1 here, because a current cell exists.
                if (CurrentCell == this["flotMoney", this.RowCount - 1])
                {
                    this.AllowTab = true;
                    // The handle is copied to a local because msg is a ref parameter, which an
                    // anonymous method cannot capture.
                    IntPtr target = msg.HWnd;
                    // BeginInvoke posts SendTab to run after this key has been fully handled.
                    // AllowTab was set just above, so the Tab branch accepts that Tab.
                    this.BeginInvoke(new MethodInvoker(delegate { this.SendTab(target); }));
                    return true;
                }
                else if (this.Columns.Contains("flotQuantity") && CurrentCell == this["flotQuantity", this.RowCount - 1])
                {
                    // Same as the amount case, for the quantity column on the last row.
                    this.AllowTab = true;
                    IntPtr target = msg.HWnd;
                    this.BeginInvoke(new MethodInvoker(delegate { this.SendTab(target); }));
                    return true;
                }
                else if (this.Columns[this.CurrentCell.ColumnIndex].Name != "flotMoney")
                {
                    // Moves to the next column by typing Right. That key comes back through the
                    // arrow-key branch, which passes it on because this column is not flotMoney.
                    System.Windows.Forms.SendKeys.Send("{RIGHT}");
                    return true;
                }

                // Return in a filled amount cell that is not on the last row goes to the base
                // grid.
                return base.ProcessCmdKey(ref msg, keyData);
            }

            //自己处理
            if (CurrentCell != null && this.Columns[this.CurrentCell.ColumnIndex].Name == "flotMoney")
            {
                // In flotMoney, every remaining key, such as digits, the decimal point or minus,
                // is left to the base grid and the editing control.
                return base.ProcessCmdKey(ref msg, keyData);
            }

            // KeyValue is the key code of keyData with the modifier bits removed, so Shift+1 and 1
            // both give 49.
            KeyEventArgs _args = new KeyEventArgs(keyData);

            //主要解决F1~F12的返回结果值ASCII不相同的问题
            if (_args.KeyValue >= 112 && _args.KeyValue <= 123)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }

            //中文输入法下方便录入输入框里处理
            //中文输入法下的返回码229
            if (_args.KeyValue == 229)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }

            //数字键
            if ((_args.KeyValue >= 48 && _args.KeyValue <= 57)
                || (_args.KeyValue >= 96 && _args.KeyValue <= 105))
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }

            //主要是为了输入“.” 号
            //小数点必须放在此判断后面
            //数字小键盘上的小数点的键值也为110
            if (CurrentCell.EditedFormattedValue.ToString().IndexOf((char)46) < 0)// 小数点的
            {
                // (char)46 is '.', so the decimal-point key codes are tested only while the editor
                // text has no point yet.
                if (_args.KeyValue == 190 || _args.KeyValue == 110)
                {
                    return base.ProcessCmdKey(ref msg, keyData);
                }
            }

            //主要是为了输入”-“号
            if (_args.KeyValue == 109 || _args.KeyValue == 189)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            // Every other key also reaches the base grid.
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="displayErrorDialogIfNoHandler"></param>
        /// <param name="e"></param>
        protected override void OnDataError(bool displayErrorDialogIfNoHandler, DataGridViewDataErrorEventArgs e)
        {
            // Cancels the edit instead of calling the base. The cell returns to its previous
            // value, no DataError event is raised and no error dialog is shown.
            this.CancelEdit();
        }

        /// <summary>
        /// Adds every non-empty flotMoney value, converted through Tools. Example: 50, empty and
        /// 20.5 give 70.5.
        /// </summary>
        public double GetSumMoney()
        {
            double result = 0;
            DataTable pTable = this.DataSource as DataTable;
            string cMoney = string.Empty;
            for (int i = 0; i < this.RowCount; i++)
            {
                cMoney = Tools.GetStringColumnValue(Rows[i].Cells["flotMoney"].Value);
                if (!string.IsNullOrEmpty(cMoney))
                {
                    result = result + Tools.GetDblColumnValue(cMoney);
                }
            }

            return result;
        }

        /// <summary>
        /// 获取除当前录入行的其余金额和
        /// </summary>
        /// <returns></returns>
        public double GetLeftSumMoney()
        {
            // Needs a current cell. Each other row's flotMoney must hold a value whose text is
            // empty or parses as a double. Example: rows of 30, 99 (current) and 20 give 50.
            double result = 0;
            DataTable pTable = this.DataSource as DataTable;
            for (int i = 0; i < this.RowCount; i++)
            {
                if (i != CurrentCell.RowIndex)
                {
                    string cMoney =Rows[i].Cells["flotMoney"].Value.ToString();
                    if (cMoney != string.Empty)
                    {
                        result = result + Double.Parse(cMoney);
                    }
                }

            }

            return result;
        }

        public bool AllowTab
        {
            get { return this.mAllowTab; }
            set { this.mAllowTab = value; }
        }

        public bool AllowPlus
        {
            get { return this.mAllowPlus; }
            set { this.mAllowPlus = value; }
        }
        /// <summary>
        /// 清空收款行中的金额值
        /// </summary>
        public void ClearAllMoney()
        {
            // Zeros the amount and overflow columns in every row, then drops the gift-token
            // records through ResetGiftToken, so amounts and token records are cleared together.
            for (int i = 0; i < this.RowCount; i++)
            {
                this.Rows[i].Cells["flotMoney"].Value = 0;
                this.Rows[i].Cells["flotOverflowMoney"].Value = 0;
            }
            this.ResetGiftToken();
        }

        /// <summary>
        /// Like ClearAllMoney, but also blanks the bank name, bank code and bill number of every
        /// row.
        /// </summary>
        public void ClearAll()
        {
            for (int i = 0; i < this.RowCount; i++)
            {
                this.Rows[i].Cells["colBankName"].Value = string.Empty;
                this.Rows[i].Cells["colBankCode"].Value = string.Empty;
                this.Rows[i].Cells["colBillNo"].Value = string.Empty;
                this.Rows[i].Cells["flotMoney"].Value = 0;
                this.Rows[i].Cells["flotOverflowMoney"].Value = 0;
            }
            this.ResetGiftToken();
        }

        private double mOweMoney = 0;
        /// <summary>
        /// The owed amount the plus key fills in. It starts at 0 until the owner sets it.
        /// </summary>
        public double OweMoney
        {
            get { return this.mOweMoney; }
            set { this.mOweMoney = value; }
        }

        /// <summary>
        /// Apportions gift-token amounts and totals the receipt. A negative GatheringMoney marks a
        /// negative receipt for the helper. If any row is a gift token and the item data has rows,
        /// ApportionDealHelper works on a copy of the bound table. From its result, each gift-token
        /// row with non-zero money has its amount and overflow written back into the grid.
        /// MoneyTotal then becomes the sum of flotMoney over the bound table.
        /// </summary>
        public void GiftToken(DataTable dtItemData, ref ModelPayMoney objModelPayMoney, DataTable dtDetailScopes)
        {
            double MoneyTotal = objModelPayMoney.GatheringMoney;
            bool isGiftTokenIn = false;
            bool isGiftToken = false;
            DataTable dtRetailVouch = this.DataSource as DataTable;
            bool isNegativeFina = false;//是否是负小票

            if (MoneyTotal < 0)
            {
                isNegativeFina = true;
            }
            for (int i = 0; i < dtRetailVouch.Rows.Count; i++)
            {
                isGiftToken = Tools.GetBoolColumnValue(dtRetailVouch.Rows[i]["fbitIsGiftToken"]);
                if (isGiftToken)
                {
                    isGiftTokenIn = true;
                }
            }

            double Money = 0;
            double MoneySum = 0;
            double OldMoney = 0;
            if (isGiftTokenIn == true
                && dtItemData != null
                && dtItemData.Rows.Count > 0)
            {
                UFIDA.Retail.Business.Common.ApportionDealHelper muAff =
               new ApportionDealHelper(dtItemData, dtRetailVouch.Copy(), isNegativeFina);

                // When the item data carries a UYLGiftItem table, that table and dtDetailScopes
                // are passed to the helper. Only this overload sets UYLGiftForItemType.
                if (dtItemData.ExtendedProperties.Contains("UYLGiftItem"))
                {
                    muAff.UYLGiftItem = dtItemData.ExtendedProperties["UYLGiftItem"] as DataTable;
                    muAff.UYLGiftForItemType = dtDetailScopes;
                }
                DataTable dtPayment = muAff.GetOverflowData();
                // Result rows are matched to grid rows by index, so the helper's table must keep
                // the grid's row order and count.
                for (int i = Rows.Count - 1; i >= 0; i--)
                {
                    isGiftToken = Tools.GetBoolColumnValue(dtPayment.Rows[i]["fbitIsGiftToken"]);
                    Money = Tools.GetDblColumnValue(dtPayment.Rows[i]["flotMoney"]);
                    OldMoney = Tools.GetDblColumnValue(dtPayment.Rows[i]["flotOverflowMoney"]);
                    // Non-gift rows, and gift rows whose computed amount is 0, keep their current
                    // grid values.
                    if (isGiftToken && Money != 0)
                    {
                        this.Rows[i].Cells["flotMoney"].Value = Money;
                        this.Rows[i].Cells["flotOverflowMoney"].Value = OldMoney;
                    }
                }
            }
            Money = 0;
            MoneySum = 0;
            // Reads the amounts back from the bound table's rows after the write-back, indexed by
            // grid row position.
            for (int i = 0; i < this.Rows.Count; i++)
            {
                Money = Tools.GetDblColumnValue(dtRetailVouch.Rows[i]["flotMoney"]);
                MoneySum = MoneySum + Money;
            }

            objModelPayMoney.MoneyTotal = MoneySum;
        }

        /// <summary>
        /// Same as the overload above, except that deleted table rows are skipped when looking for
        /// gift tokens, and no detail scope table is passed to the helper.
        /// </summary>
        public void GiftToken(DataTable dtItemData, ref ModelPayMoney objModelPayMoney)
        {
            double MoneyTotal = objModelPayMoney.GatheringMoney;
            bool isGiftTokenIn = false;
            bool isGiftToken = false;
            DataTable dtRetailVouch = this.DataSource as DataTable;
            bool isNegativeFina = false;//是否是负小票

            if (MoneyTotal < 0)
            {
                isNegativeFina = true;
            }

            for (int i = 0; i < dtRetailVouch.Rows.Count; i++)
            {
                if (dtRetailVouch.Rows[i].RowState != DataRowState.Deleted)
                {
                    isGiftToken = Tools.GetBoolColumnValue(dtRetailVouch.Rows[i]["fbitIsGiftToken"]);
                    if (isGiftToken)
                    {
                        isGiftTokenIn = true;
                    }
                }
            }

            double Money = 0;
            double MoneySum = 0;
            double OldMoney = 0;
            if (isGiftTokenIn == true
                && dtItemData != null
                && dtItemData.Rows.Count > 0)
            {
                UFIDA.Retail.Business.Common.ApportionDealHelper muAff =
                    new ApportionDealHelper(dtItemData, dtRetailVouch.Copy(), isNegativeFina);
                if (dtItemData.ExtendedProperties.Contains("UYLGiftItem"))
                {
                    muAff.UYLGiftItem = dtItemData.ExtendedProperties["UYLGiftItem"] as DataTable;
                }
                DataTable dtPayment = muAff.GetOverflowData();
                for (int i = Rows.Count - 1; i >= 0; i--)
                {
                    isGiftToken = Tools.GetBoolColumnValue(dtPayment.Rows[i]["fbitIsGiftToken"]);
                    Money = Tools.GetDblColumnValue(dtPayment.Rows[i]["flotMoney"]);
                    OldMoney = Tools.GetDblColumnValue(dtPayment.Rows[i]["flotOverflowMoney"]);
                    if (isGiftToken && Money != 0)
                    {
                        this.Rows[i].Cells["flotMoney"].Value = Money;
                        this.Rows[i].Cells["flotOverflowMoney"].Value = OldMoney;
                    }
                }
            }
            Money = 0;
            MoneySum = 0;
            for (int i = 0; i < this.Rows.Count; i++)
            {
                Money = Tools.GetDblColumnValue(dtRetailVouch.Rows[i]["flotMoney"]);
                MoneySum = MoneySum + Money;
            }
            objModelPayMoney.MoneyTotal = MoneySum;
        }

        /// <summary>
        /// Builds the empty schema for the gift-token records kept under the GiftTokenCodeData
        /// extended property. Column types are as set here; for example, fbitElecGift is a string
        /// and fintUYLQuantity a double, so values stored later must convert to them.
        /// </summary>
        private DataTable CreateGiftTokenData()
        {
            DataTable dtTemp = new DataTable();
            DataColumn dcTemp = new DataColumn();

            dcTemp.DataType = typeof(string);// 代金券主表ID
            dcTemp.ColumnName = "fchrGiftTokenID";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();

            dcTemp.DataType = typeof(string);//商品ID
            dcTemp.ColumnName = "fchrItemID";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();

            dcTemp.DataType = typeof(string);//代金券编码
            dcTemp.ColumnName = "fchrGiftTokenCode";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();

            dcTemp.DataType = typeof(string);//收款方式ID
            dcTemp.ColumnName = "fchrSettleID";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();

            dcTemp.DataType = typeof(string);//代金券表体ID
            dcTemp.ColumnName = "fchrGatheringVouchGiftTokenDetailID";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();

            dcTemp.DataType = typeof(int);
            dcTemp.ColumnName = "fbitSN";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();

            dcTemp.DataType = typeof(string);
            dcTemp.ColumnName = "fchrFailed";
            dtTemp.Columns.Add(dcTemp);
            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(string);
            dcTemp.ColumnName = "fbitElecGift";//是否为电子券
            dtTemp.Columns.Add(dcTemp);
           
            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(int);
            dcTemp.ColumnName = "fbitIsUYL";
            dtTemp.Columns.Add(dcTemp);
            
            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(int);
            dcTemp.ColumnName = "fintUYLType";
            dtTemp.Columns.Add(dcTemp);

            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(double);
            dcTemp.ColumnName = "fintUYLQuantity";
            dtTemp.Columns.Add(dcTemp);

            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(string);
            dcTemp.ColumnName = "fchrICouponID";
            dtTemp.Columns.Add(dcTemp);

            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(string);
            dcTemp.ColumnName = "ts";
            dtTemp.Columns.Add(dcTemp);

            dcTemp = new DataColumn();
            dcTemp.DataType = typeof(double);
            dcTemp.ColumnName = "flotMoney";
            dtTemp.Columns.Add(dcTemp);
            return dtTemp;
        }

        /// <summary>
        /// Replaces the gift-token record table with an empty one, then removes any extended
        /// property whose key equals a row's colSettleID text. Requires DataSource to be a
        /// DataTable and every colSettleID cell to be non-null.
        /// </summary>
        public void ResetGiftToken()
        {
            DataTable dtRetailVouch = this.DataSource as DataTable;
            //GiftTokenRecord 代金券记录
            dtRetailVouch.ExtendedProperties["GiftTokenCodeData"] = CreateGiftTokenData();

            // The loop bound is the table's row count, while the value is read from the grid row
            // at the same index, so both must hold the same rows.
            for (int i = 0; i < dtRetailVouch.Rows.Count; i++)
            {
                string SettleID = Rows[i].Cells["colSettleID"].Value.ToString();
                if (dtRetailVouch.ExtendedProperties.Contains(SettleID))
                {
                    dtRetailVouch.ExtendedProperties.Remove(SettleID);
                }
            }
        }

        /// <summary>
        /// Column-header image. The setter stores any value that differs from the current one, and
        /// also stores it when the field is null.
        /// </summary>
        private System.Drawing.Image _ColumnHeaderBackgroudImage;
        /// <summary>
        /// 设置控件列头背景图片
        /// </summary>
        [Description("设置控件列头背景图片"), Category("Appearance")]
        public System.Drawing.Image ColumnHeaderBackgroudImage
        {
            get
            {
                return this._ColumnHeaderBackgroudImage;
            }
            set
            {
                if ((this._ColumnHeaderBackgroudImage == null) || (!(this._ColumnHeaderBackgroudImage.Equals(value))))
                {
                    this._ColumnHeaderBackgroudImage = value;
                }
            }
        }

        /// <summary>
        /// Default right border colour of column headers. The setter assigns only when the colour
        /// differs.
        /// </summary>
        private System.Drawing.Color _ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(0x94, 0xb7, 0xf1);
        /// <summary>
        /// 设置控件列头右边框颜色
        /// </summary>
        [Description("设置控件列头右边框颜色"), Category("Appearance")]
        public System.Drawing.Color ColumnHeaderBorderRightColor
        {
            get
            {
                return this._ColumnHeaderBorderRightColor;
            }
            set
            {
                if (!(this._ColumnHeaderBorderRightColor.Equals(value)))
                {
                    this._ColumnHeaderBorderRightColor = value;
                }
            }
        }

        /// <summary>
        /// Default bottom border colour of column headers. The setter assigns only when the colour
        /// differs.
        /// </summary>
        private System.Drawing.Color _ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(100, 176, 243);
        /// <summary>
        /// 设置控件列头下边框颜色
        /// </summary>
        [Description("设置控件列头下边框颜色"), Category("Appearance")]
        public System.Drawing.Color ColumnHeaderBorderBottomColor
        {
            get
            {
                return this._ColumnHeaderBorderBottomColor;
            }

            set
            {
                if (!(this._ColumnHeaderBorderBottomColor.Equals(value)))
                {
                    this._ColumnHeaderBorderBottomColor = value;
                }
            }
        }

        private System.Drawing.Image _RowHeaderBackgroundImage;
        /// <summary>
        /// 设置控件行头背景图片
        /// </summary>
        [Description("设置控件行头背景图片"), Category("Appearance")]
        public System.Drawing.Image RowHeaderBackgroundImage
        {
            get
            {
                return this._RowHeaderBackgroundImage;
            }

            set
            {
                if ((this._RowHeaderBackgroundImage == null) || (!(this._RowHeaderBackgroundImage.Equals(value))))
                {
                    this._RowHeaderBackgroundImage = value;
                }
            }
        }

        /// <summary>
        /// Row-header text defaults to white in a 9-point regular font. These setters assign
        /// without comparing.
        /// </summary>
        private System.Drawing.Color _RowHeaderForeColor = System.Drawing.Color.White;
        /// <summary>
        /// 设置控件行头字体颜色
        /// </summary>
        [Description("设置控件行头字体颜色"), Category("Appearance")]
        public System.Drawing.Color RowHeaderForeColor
        {
            get
            {
                return this._RowHeaderForeColor;
            }

            set
            {
                this._RowHeaderForeColor = value;
            }
        }

        private System.Drawing.Font _RowHeaderFont = new System.Drawing.Font("宋体", 9, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
        /// <summary>
        /// 设置控件行头字体
        /// </summary>
        [Description("设置控件行头字体"), Category("Appearance")]
        public System.Drawing.Font RowHeaderFont
        {
            get
            {
                return this._RowHeaderFont;
            }
            set
            {
                this._RowHeaderFont = value;
            }
        }

        private System.Drawing.Image _RowHeaderHighLightBackgroundImage;
        /// <summary>
        /// 设置控件行头高亮时背景图片
        /// </summary>
        [Description("设置控件行头高亮时背景图片"), Category("Appearance")]
        public System.Drawing.Image RowHeaderHighLightBackgroundImage
        {
            get
            {
                return this._RowHeaderHighLightBackgroundImage;
            }

            set
            {
                this._RowHeaderHighLightBackgroundImage = value;
            }
        }

        private System.Drawing.Image _RowCellHighLightBackgroundImage;
        /// <summary>
        /// 设置控件行单元格高亮时背景图片
        /// </summary>
        [Description("设置控件行单元格高亮时背景图片"), Category("Appearance")]
        public System.Drawing.Image RowCellHighLightBackgroundImage
        {
            get
            {
                return this._RowCellHighLightBackgroundImage;
            }

            set
            {
                this._RowCellHighLightBackgroundImage = value;
            }
        }

        private bool _IsShowRowHead = true;
        /// <summary>
        /// 设置控件行是否显示行头
        /// </summary>
        [Description("设置控件行是否显示行头"), Category("Appearance")]
        public bool IsShowRowHead
        {
            get
            {
                return this._IsShowRowHead;
            }

            set
            {
                this._IsShowRowHead = value;
            }
        }

        private bool _IsFormRetail = true;
        /// <summary>
        /// 设置是否是被FormRetail调用
        /// </summary>
        [Description("设置是否是被FormRetail调用"), Category("Appearance")]
        public bool IsFormRetail
        {
            get
            {
                return this._IsFormRetail;
            }

            set
            {
                this._IsFormRetail = value;
            }
        }

        /// <summary>
        /// The paint and cell-enter overrides forward to the base unchanged, so drawing and cell
        /// entry behave as in a plain DataGridView.
        /// </summary>
        protected override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            base.OnRowPrePaint(e);
        }

        protected override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
            base.OnRowPostPaint(e);
        }

        protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            base.OnCellPainting(e);
        }


        protected override void OnCellEnter(DataGridViewCellEventArgs e)
        {
            base.OnCellEnter(e);
        }

        /// <summary>
        /// A value set in code on the cell being edited (the owed amount put on a settle row) shows in
        /// its editing control, so that ending the edit keeps it. Windows' grid commits only what the
        /// cashier typed; Mono's commits the editing control's text as it stands, which would put the
        /// old amount back.
        /// </summary>
        protected override void OnCellValueChanged(DataGridViewCellEventArgs e)
        {
            // The base runs first, so CellValueChanged handlers see the new value before the
            // editor is refreshed.
            base.OnCellValueChanged(e);
            // Only a change to the current cell, made while it is in edit mode and not dirty,
            // triggers the refresh. A dirty cell means the cashier has typed, so typed input is
            // never replaced.
            if (IsCurrentCellInEditMode && !IsCurrentCellDirty && CurrentCell != null
                && CurrentCell.RowIndex == e.RowIndex && CurrentCell.ColumnIndex == e.ColumnIndex)
            {
                RefreshEdit();
            }
        }

        /// <summary>
        /// Dispose all managed and unmanaged code
        /// </summary>
        /// <param name="disposing">Indicate is disposing and has a desire to dispose managed code</param>
        protected override void Dispose(bool disposing)
        {
            // Dispose all managed and unmanaged code references
            if (disposing && (components != null))
            {
                // The container is disposed only on an explicit Dispose, and only when it has been
                // created.
                components.Dispose();
            }

            // pass the base class
            base.Dispose(disposing);
        }

        /// <summary>
        /// Container for all the components
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Design time initialise of the control.Not to add any code here
        /// </summary>
        private void InitializeComponent()
        {

        }
    }
}
