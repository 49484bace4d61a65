/*
 * Connects the member search box to a card reader or to a keyboard-style card swipe, and turns a
 * finished read into a member search. Both paths fill the search box and send a synthetic Enter,
 * which runs VipSearchBtn_Click. The reader path polls the device when timer2 fires, and
 * TimerTranFlag keeps reads from overlapping. The keyboard path collects keystrokes in
 * pressTempString and hands them on as one code. The remaining methods copy a chosen member's
 * table row into the form's fields, check that a card is usable, look up a payment code, and
 * decide where the cursor goes; Initilize must run first, because it creates timer2 and attaches
 * the handlers.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Xml;
using System.Windows.Forms;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Interfaces;
using System.Linq;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail : System.Windows.Forms.Form, ICheckableForm, IDataWindow
    {
        /// <summary>
        /// 初始化控件及方法
        /// </summary>
        public void Initilize()
        {
            #region 读卡相关事件
            // timer2 is created here, disabled, with a 500 ms interval. InitReadEquipment enables
            // it only when the reader opens, and StartTime can later replace the interval with the
            // configured one.
            components = new System.ComponentModel.Container();
            timer2 = new System.Windows.Forms.Timer(components);
            timer2.Interval = 500;
            timer2.Tick += new System.EventHandler(timer2_Tick);

            this.KeyDown += new System.Windows.Forms.KeyEventHandler(FormRetail_KeyDown);
            // Once this is attached, any change to the search box text, including text set from
            // code in ReadCardByEquipment and CheckVipCashCode, clears the selected member in
            // VipSearchTxt_TextChanged.
            VipSearchTxt.TextBox.TextBox.TextChanged += new System.EventHandler(VipSearchTxt_TextChanged);
            VipSearchTxt.TextBox.ContextMenu = new System.Windows.Forms.ContextMenu();
            InitReadEquipment();
            VipSearchTxt.TextBox.ContextMenu = new System.Windows.Forms.ContextMenu();
            // While VIPCardMode is "1", this handler holds back typed characters and collects them
            // as a card code.
            VipSearchTxt.TextBox.TextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(TextBox_KeyPress);//绑定光标事件

            VipSearchTxt.TextBox.Click += new EventHandler(VipSearchTextBox_Click);
            #endregion
        }
        void VipSearchTextBox_Click(object sender, EventArgs e)
        {
            // Each click tries again to open the reader, so a device that failed at startup can be
            // picked up later.
            InitReadEquipment();
        }
        /// <summary>
        /// 快捷键处理
        /// </summary>
        private void FormRetail_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // KeyValue 27 is Esc and 13 is Enter. CardTextLeaveMethod sends Keys.Enter, whose
            // KeyValue is 13, so a card read goes down the same path as a typed Enter.
            switch (e.KeyValue)
            {
                ///点击Esc快捷键
                case 27:
                    // Setting blnOK to false before Close marks the form as dismissed without a
                    // result.
                    blnOK = false; this.Close();
                    break;
                case 13:
                    // A blank or whitespace-only search box makes Enter do nothing, so no empty
                    // member search runs.
                    if (VipSearchTxt.TextBox.TextBox.Text.Trim().Equals(""))
                    {
                        return;
                    }

                    this.VipSearchBtn_Click(sender, e);
                    break;
            }
        }


        #region 会员卡读卡功能
        /// <summary>
        /// 读卡器离开事件
        /// </summary>
        public void CardTextLeaveMethod()
        {
            // Builds an Enter key event so that a completed card read starts the member search
            // exactly like a manual Enter.
            KeyEventArgs keyEventArgs = new KeyEventArgs(Keys.Enter);
            this.FormRetail_KeyDown(this, keyEventArgs);
        }

        //初始化读卡器
        public void InitReadEquipment()
        {
            try
            {
                // On the first call, cardcom is null, so the factory is created and the device is
                // opened. On later calls, only a failed open is tried again. Exceptions from the
                // device are swallowed, so a missing reader never stops the form.
                if (cardcom == null)
                {
                    cardcom = new ReadCardBaseFactory();
                    Icardcom = cardcom.GetInstance();
                    isopenReadEquipment = Icardcom.OpenEquipment();
                    if (isopenReadEquipment)
                    {
                        // A successful open starts polling, and TimerTranFlag is set so the first
                        // tick may read.
                        this.timer2.Enabled = true;
                        TimerTranFlag = true;
                    }
                    if (this.timer2.Enabled)
                    {

                        // When the reader is polling and VIPCardMode is "1", the box becomes
                        // read-only, so codes can come only from the device.
                        if (UFIDA.Retail.Common.Tools.GetStringSysPara("VIPCardMode") == "1")
                        {
                            this.VipSearchTxt.TextBox.TextBox.ReadOnly = true;
                        }
                    }
                    else
                    {
                        //未开启读卡设备情况下，由businesOperate对象统一读取设备信息
                        businesOperate.GetReadConfig();
                        // With no reader open, typed input is allowed to act as a card swipe;
                        // ReadCardByEquipment checks this flag.
                        this.OnlyWriteByInPutRate = false;
                    }

                }
                else
                {
                    if (isopenReadEquipment == false)
                    {
                        isopenReadEquipment = Icardcom.OpenEquipment();

                        if (isopenReadEquipment)
                        {
                            this.timer2.Enabled = true;
                            TimerTranFlag = true;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        private void timer1_Tick(object sender, System.EventArgs e)
        {
            if (TimerTranFlag)
            {
                // The flag is cleared before the read so that a tick arriving during a slow device
                // call skips the read. ReadCardByEquipment sets it back to true when the device is
                // open.
                TimerTranFlag = false;
                ReadCardByEquipment();
            }
        }
        /// <summary>
        /// 关闭时自动关闭数码称重
        /// </summary>
        private void FormRetail_Deactivate(object sender, EventArgs e)
        {
            try
            {
                // Leaving the form releases the digital scale and the card reader. Any failure is
                // only logged, so deactivation always completes.
                DeactiveDigitalScale();
                CardReadClose();
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        //开始读卡
        public void ReadCardByEquipment()
        {
            strSCID = "";
            if (isopenReadEquipment == true)
            {
                TimerTranFlag = true;
                if (Icardcom != null)
                {
                    DateTime b = System.DateTime.Now;
                    string words = "";
                    // Both values are filled by reference. words is the card text to put in the
                    // search box, and strSCID was reset to empty above.
                    Icardcom.GetStoredCardNum(ref strSCID, ref words);
                    DateTime e = System.DateTime.Now;
                    if (words != "")
                    {
                        // A read equal to the current box text is ignored, so a card left on the
                        // reader does not start the same search on every tick.
                        if (words != ((Control)this.VipSearchTxt.TextBox).Text)
                        {
                            this.VipSearchTxt.TextBox.TextBox.Text = words;
                            Icardcom.Equipmentbeep(10);
                            CardTextLeaveMethod();
                        }
                    }
                    else//超时处理
                    {
                        // The time fields are compared separately. For example, a start at
                        // 10:00:01 and an end at 10:00:04 gives oversecond = 3, so polling stops
                        // when the reader returns nothing.
                        int overminute = e.Minute - b.Minute;
                        int oversecond = e.Second - b.Second;
                        if (oversecond > 2 || overminute > 1)
                        {
                            this.timer2.Enabled = false;
                        }
                    }
                }
            }
            else
            {  //如果设置为键盘直接使用则读卡方式为不允许用读卡器
                // Keyboard-swipe mode: the characters collected by TextBox_KeyPress are treated as
                // one card code.
                if (!OnlyWriteByInPutRate)
                {
                    //组合键值 
                    if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= this.businesOperate.MaxReadLength)
                    {
                        // A buffer counts as a card only when its trimmed text is non-empty and
                        // its length reaches MaxReadLength. For example, with MaxReadLength 8,
                        // "12345678" is submitted and "123" is dropped.
                        this.VipSearchTxt.TextBox.TextBox.Text = pressTempString.Trim();
                        CardTextLeaveMethod();
                    }

                    // The buffer is cleared and the timer stopped whether or not a code was
                    // submitted, so every burst of keys is judged on its own.
                    pressTempString = "";
                    this.timer2.Enabled = false;
                }

            }
        }

        //开启timer
        public void StartTime()
        {
            // A running timer is left alone, so repeated keystrokes do not restart its interval.
            // The configured TimeInterval replaces the startup value of 500 ms.
            if (timer2.Enabled == false)
            {
                this.timer2.Enabled = true;
                this.TimerTranFlag = true;
                this.timer2.Interval = this.businesOperate.TimeInterval;
            }
        }

        public void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Every keypress retries the device and starts the timer, so the collected buffer is
            // checked one interval after typing begins.
            InitReadEquipment();
            StartTime();
            e.Handled = false;
            if (UFIDA.Retail.Common.Tools.GetStringSysPara("VIPCardMode") == "1")
            {

                // In card mode, backspace always passes through to the box.
                if (e.KeyChar.ToString() == "\b")   //回退键不屏蔽
                {
                    return;
                }
                // Enter passes through only when characters have been collected. An Enter with an
                // empty buffer falls through to the final branch and is held back.
                if (e.KeyChar.ToString() == "\r" && pressTempString != "")   //读卡用户要求回车跳转保持不变 
                {
                    return;
                }
                else if ((UFIDA.Retail.GatheringReceipt.business.BusinesOperate.IsNumbOrChart(e.KeyChar.ToString())))
                {
                    // Digits and letters, as IsNumbOrChart defines them, are added to
                    // pressTempString and kept out of the box; any other character is simply held
                    // back.
                    if (string.IsNullOrEmpty(pressTempString.Trim()))
                        pressTempString = e.KeyChar.ToString();
                    else
                        pressTempString += e.KeyChar.ToString();
                    e.Handled = true;
                }
                else
                {
                    e.Handled = true;
                }

            }
        }

        #endregion

        /// <summary>
        /// vip/cash文本更改事件
        /// </summary>
        public void VipSearchTxt_TextChanged(object sender, EventArgs e)
        {
            // Any edit to the search text drops the current member selection, so a later search
            // cannot reuse a member chosen for different text.
            if (!string.IsNullOrEmpty(fchrVipConsumerID))
            {
                isChecked = false;
                fchrVipConsumerID = null;
                fchrCodeSelected = "";
                fchrVipIDSelected = "";
            }
            if (sender.ToString().Length == 0)
            {
                cardScanner1.ClearOldCardCode();
            }
        }

        /// <summary>
        /// 返回会员卡选中标志 
        /// </summary>
        public bool CheckNeedCard
        {
            get
            {
                // Orders from the 电商平台 source skip the card check. Note that reading this property
                // is not free of side effects.
                if (fchrSource != "电商平台")
                {
                    // When the member's card class needs a physical card but no code was entered,
                    // a message is shown and fintCard is reset. The next read therefore returns
                    // true unless fintCard is set again.
                    if (fintCard == true && string.IsNullOrEmpty(fchrCodeSelected))
                    {
                        ItemData.MessageBox("VIP折扣", "VIP0030");
                        fintCard = false;
                        return false;
                    }
                    return true;
                }
                return true;
            }
        }

        //光标按照真实值确定位置
        /// <summary>
        /// 光标按照真实值确定位置
        /// </summary>
        /// <param name="ItemFillControl">物料是否填充真实值</param> 
        /// <param name="IsMoveCursorToUc3">是否有需要跳转到 uc3</param> 
        public void ShowCursorLocation(bool ItemFillControl, bool IsMoveCursorToUc3)
        {
            ////商品界面还没有建好
            if (this.uc3 != null)
            {
                // The cursor jumps to the next item line only when items already exist,
                // FormerReceiptNoVip is false, the caller asked for it, and both the touch-panel
                // and auto-jump settings are on.
                if (ItemFillControl)
                {
                    //状态条::: 数码称 单据与会员！：：单据配置：  商品录入口光标跳转方式
                    if (this.ItemData.Count != 0 && !RetailBillEvents.FormerReceiptNoVip)//商品已经扫描
                    {
                        if (IsMoveCursorToUc3 && SysPara.GetBoolean("IsTouchPanel") && Tools.GetBoolSysPara("AutoJumpNextLine"))
                        {
                            this.uc3.TextBox.TextBox.Focus();
                            this.uc3.TextBox.TextBox.SelectAll();
                            return;
                        }
                    }
                }
            }

            // The VIPEnterDiscount key in the receipt layout XML controls whether the member panel
            // shows. A missing node, or an IsDisplay value that is not true, hides the panel and
            // sends focus to the item entry.
            XmlNode node2 = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPEnterDiscount']");
            bool blnVIPEnterDiscount = false;
            if (node2 != null)
            {
                blnVIPEnterDiscount = Tools.GetBoolColumnValue(node2.Attributes["IsDisplay"].Value);
                Tools.GetStringColumnValue(node2.Attributes["Type"].Value);
                string keyNameText = node2.Attributes["KeyText"].Value;
                string type2 = node2.Attributes["Type"].Value; //选项是会员 还是会员返利
            }
            if (blnVIPEnterDiscount)
            {
                HeadPanel.Visible = true;
                #region 录入会员手机号

                //将Vip自动弹出限制到录入商品之前，如果已经选择商品行则不弹出vip
                if (IsAutoPopVipImport() && !ItemFillControl && !IsMoveCursor)
                {
                    this.VipSearchTxt.TextBox.TextBox.Select();
                    this.VipSearchTxt.TextBox.TextBox.Focus();
                    this.VipSearchTxt.TextBox.TextBox.SelectAll();
                }
                else
                {
                    if (IsMoveCursorToVip)
                    {
                        // A pending request to move to the member box is used once and then
                        // cleared.
                        IsMoveCursorToVip = false;
                        this.VipSearchTxt.TextBox.TextBox.Select();
                        this.VipSearchTxt.TextBox.TextBox.Focus();
                        this.VipSearchTxt.TextBox.TextBox.SelectAll();
                    }
                    else
                    {
                        IsMoveCursor = false;
                        refItem.Select();
                        refItem.Focus();
                        refItem.SelectAll();
                    }
                }

                #endregion
            }
            else
            {
                HeadPanel.Visible = false;
                refItem.Select();
                refItem.Focus();
                refItem.SelectAll();
            }
        }
        public void SetCardsRelatedValue(frmSelectVip dlg, DataTable table)
        {
            fchrVipIDSelected = dlg.VipConsumerID;
            // Every value comes from the row the dialog selected, and iSelectedIndex must point
            // into the table.
            fchrVipPointPayRuleID = table.Rows[dlg.iSelectedIndex]["fchrVIPPointPayRuleID"].ToString();
            fchrVipCardClassID = table.Rows[dlg.iSelectedIndex]["fchrVIPCardClassID"].ToString();
            fchrBirthYear = table.Rows[dlg.iSelectedIndex]["fintBirthdayYear"].ToString();
            fchrBirthMonth = table.Rows[dlg.iSelectedIndex]["fintBirthdayMonth"].ToString();
            fchrBirthDay = table.Rows[dlg.iSelectedIndex]["fintBirthdayDay"].ToString();
            fdecVipDiscountRate = table.Rows[dlg.iSelectedIndex]["fdecvipdiscountrate"].ToString();
            fchrAddPointRuleID = table.Rows[dlg.iSelectedIndex]["fchrAddPointRuleID"].ToString();
            fintWechatID = table.Rows[dlg.iSelectedIndex]["fintWechatID"].ToString();
            fchrVipMobilePhone = table.Rows[dlg.iSelectedIndex]["fnarmobilephone"].ToString();
            fchrOpenID = table.Rows[dlg.iSelectedIndex]["fchrOpenID"].ToString();
            fchrSource = table.Rows[dlg.iSelectedIndex]["fchrSource"].ToString();
            fchrPointBalance = dlg.Point.ToString();
            // A code that is already chosen, such as one from a card read, is kept; the dialog's
            // code is used only when none is set.
            if (String.IsNullOrEmpty(fchrCodeSelected))
                fchrCodeSelected = dlg.VipCode.Trim();
            fchrVipCustomerName = dlg.VipConsumerName;
            fchrVipCardTypeID = dlg.CardTypeID;
            fchrVipCardClassName = dlg.CardClassName;
            fchrVipConsumerID = dlg.VipConsumerID;
            vipConsumerID = dlg.VipConsumerID;
            fintCard = dlg.NeedCard;
            // dsVipInfo is replaced by a copy of the table's structure that holds only the
            // selected row, so later member lookups read this one member.
            DataTable VipConsumer_Table = table.Clone();
            VipConsumer_Table.Rows.Add(table.Rows[dlg.iSelectedIndex].ItemArray); //这句确保了表是单行记录。
            VipOperate.dsVipInfo.Tables.Clear();
            VipOperate.dsVipInfo.Tables.Add(VipConsumer_Table);
        }
        public bool SelectVipConsumer(DataTable table)
        {
            // billDate must be a date that DateTime.Parse accepts, or this throws before any
            // dialog appears.
            frmSelectVip dlg = new frmSelectVip(table, DateTime.Parse(billDate));
            dlg.VipCode = VipSearchTxt.TextBox.TextBox.Text.Trim().Trim();
            // The dialog opens only when it asks to be shown. Otherwise a member it has already
            // settled on is applied without asking, and with no member the method returns false.
            if (dlg.NeedShow())
            {
                System.Windows.Forms.DialogResult result = dlg.ShowDialog(this);

                if (result == DialogResult.OK)
                {
                    SetCardsRelatedValue(dlg, table);
                    return true;
                }
                else
                {
                    // Cancelling the dialog removes all member data and the card requirement, so
                    // the receipt carries no member.
                    dlg.VipCode = "";
                    fintCard = false;
                    ClearVipInfo();
                    return false;
                }

            }
            else if (!string.IsNullOrEmpty(dlg.VipConsumerID))
            {
                SetCardsRelatedValue(dlg, table);
            }
            else
                return false;

            return true;
        }
        public bool CheckVipCashCode(string searchValue)
        {
            string error = string.Empty;
            DataSet ds = InTerfaceCartSavingOperater.QueryGatheringCode(searchValue, ref error);
            // Any error text from the lookup counts as a failure, whatever data came back.
            if (!string.IsNullOrEmpty(error)) {
                return false;
            }
            if (ds != null && ds.Tables.Count > 0)
            {
                DataRow drCashCode = ds.Tables[0].Rows[0];
                if (drCashCode != null)
                {
                    string strVipPhone = Tools.GetStringColumnValue(drCashCode["fchrCustomerPhone"]);
                    // The customer's phone is written into the search box, which also clears any
                    // member that was already selected.
                    VipSearchTxt.TextBox.TextBox.Text = strVipPhone;
                    // Each amount is formatted with the money format and then read back as a
                    // number, so the stored value is rounded to the shown precision.
                    CashCodeTopGatheringMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(drCashCode["flotNoPasswordLimit"]).ToString(SysPara.FormatMoney()));
                    CashCodeBeforeMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(drCashCode["flotAmount"]).ToString(SysPara.FormatMoney()));
                    CashCodeBeforeDisMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(drCashCode["flotDisAmount"]).ToString(SysPara.FormatMoney()));
                    CashCodeMobilePhone = Tools.GetStringColumnValue(drCashCode["fchrCustomerPhone"]);
                    CashCodeMemo = Tools.GetStringColumnValue(drCashCode["fchrMemo"]);
                    CashCode = searchValue;
                }
                return true;
            }
            else
            {
                return false;
            }
        }
        public bool VaildIsDisable(DataTable objTable)
        {
            //检查vip卡合法性

            bool fbitNoUsed = Tools.GetBoolColumnValue(objTable.Rows[0]["fbitNoUsed"]);
            DateTime dtmStart = DateTime.MinValue;
            DateTime dtmEnd = DateTime.MaxValue;

            if (fbitNoUsed)
            {
                ItemData.MessageBox("VIP折扣", "VIP0027");
                return false;
            }
            if (Tools.GetStringColumnValue(objTable.Rows[0]["fdtmEnd"]).Length > 0)
            {
                // If fdtmEnd cannot be parsed, dtmEnd becomes DateTime.MinValue, which is before
                // any bill date, so the card is refused as expired.
                DateTime.TryParse(Tools.GetStringColumnValue(objTable.Rows[0]["fdtmEnd"]), out dtmEnd);
                if (dtmEnd.Date < DateTime.Parse(this.billDate).Date)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0028");
                    return false;
                }
            }
            if (Tools.GetStringColumnValue(objTable.Rows[0]["fdtmStop"]).Length > 0)
            {
                // dtmEnd is reused for the stop date. If this value cannot be parsed, it becomes
                // MinValue and the check passes. A parsed stop date on or after the bill date is
                // refused.
                DateTime.TryParse(Tools.GetStringColumnValue(objTable.Rows[0]["fdtmStop"]), out dtmEnd);
                if (dtmEnd.Date >= DateTime.Parse(billDate).Date)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0027");
                    return false;
                }
            }
            return true;
        }
        public void SetFieldValue(DataTable objTable)
        {
            // All member fields are taken from row 0 of the lookup result, so the table must hold
            // at least one row.
            fchrVipPointPayRuleID = objTable.Rows[0]["fchrVIPPointPayRuleID"].ToString();
            fchrVipCardClassID = objTable.Rows[0]["fchrVIPCardClassID"].ToString();
            fchrBirthYear = objTable.Rows[0]["fintBirthdayYear"].ToString();
            fchrBirthMonth = objTable.Rows[0]["fintBirthdayMonth"].ToString();
            fchrBirthDay = objTable.Rows[0]["fintBirthdayDay"].ToString();
            fdecVipDiscountRate = objTable.Rows[0]["fdecvipdiscountrate"].ToString();
            fchrAddPointRuleID = objTable.Rows[0]["fchrAddPointRuleID"].ToString();
            fchrVipConsumerID = objTable.Rows[0]["fchrvipconsumerid"].ToString();
            vipConsumerID = objTable.Rows[0]["fchrvipconsumerid"].ToString();
            fchrSource = objTable.Rows[0]["fchrSource"].ToString();
            // The point balance goes through GetDblColumnValue before it becomes text.
            fchrPointBalance = Tools.GetDblColumnValue(objTable.Rows[0]["flotPointBalance"]).ToString();
            fchrVipCustomerName = objTable.Rows[0]["fnarconsumername"].ToString();
            fchrVipCardTypeID = objTable.Rows[0]["fchrVIPCardTypeID"].ToString();
            fchrVipCardClassName = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVIPCardClassName"]);
            fintCard = Tools.GetBoolColumnValue(objTable.Rows[0]["fintCard"]);
            // These three columns are optional. When a column is missing, the field keeps whatever
            // value it already had rather than being cleared.
            if (objTable.Columns.Contains("fintWechatID"))
            {
                fintWechatID = objTable.Rows[0]["fintWechatID"].ToString();
            }
            if (objTable.Columns.Contains("fchrOpenID"))
            {
                fchrOpenID = objTable.Rows[0]["fchrOpenID"].ToString();
            }
            if (objTable.Columns.Contains("fnarmobilephone"))
            {
                fchrVipMobilePhone = objTable.Rows[0]["fnarmobilephone"].ToString();
            }
        }
    }
}
