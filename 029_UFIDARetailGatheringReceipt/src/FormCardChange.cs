/*
 * Moves a stored-value card account from an old card to a new card. The old and new card are found
 * either by typing or swiping a card code, or by phone and customer name, through
 * InTerfaceCartSavingOperater.CardQuery, and the match is stored in the public fields
 * cardID/cardCode/amount/isStop and their *New counterparts. DoChange queries both sides again
 * through BeforeDoChangeForOld and BeforeDoChangeForNew, checks the pair, optionally checks an SMS
 * code, asks for confirmation, may write a balance onto the new physical card, and then calls
 * ChangeCardCode. A timer polls the card reader (ReadCardByEquipment) and fills whichever card box
 * has focus. It caches the on-card balance in oldCardMoney/newCardMoney, which replaces the server
 * balance when offline use is allowed. The field strSCID is scratch state shared by the query
 * methods and the reader, so each query sets it just before use.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using System.Data;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.NPos;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.Business.Session;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormCardChange : Form
    {
        /// <summary>
        /// 旧储值卡账户ID
        /// </summary>
        private string strSCIDOld = "";
        /// <summary>
        /// 新储值卡账户ID
        /// </summary>
        private string strSCIDNew = "";
        /// <summary>
        /// 储值卡账户ID
        /// </summary>
        private string strSCID = "";

        /// <summary>
        /// 储值卡的存在（或停用）的显示
        /// </summary>
        private string isExistShow = "";
        private string fchrItemID = "";
        /// <summary>
        /// Starts true. InitReadEquipment sets it false only when no reader was opened and
        /// StoredCardMode is not "3". While false, ReadCardByEquipment handles the keyboard buffer
        /// path instead of doing nothing.
        /// </summary>
        private bool OnlyWriteByInPutRate = true;
        /// <summary>
        /// Collects letters and digits typed while StoredCardMode is "1", so a keyboard-style card
        /// swipe can be recognised as one burst. ReadCardByEquipment reads it and empties it on
        /// each keyboard-path tick.
        /// </summary>
        private string pressTempString = "";
        /// <summary>
        /// After GetReadConfig runs it supplies TimeInterval, which StartTime uses, and
        /// MaxReadLength, which ReadCardByEquipment uses.
        /// </summary>
        private BusinesOperate businesOperate = new BusinesOperate();

        /// <summary>
        /// 旧卡ID
        /// </summary>
        public string cardID = "";
        /// <summary>
        /// 旧卡号
        /// </summary>
        public string cardCode = "";
        /// <summary>
        /// 储值卡余额
        /// </summary>
        public string flotAmount = "";
        /// <summary>
        /// 手机号码
        /// </summary>
        public string phone = "";
        /// <summary>
        /// 客户名称
        /// </summary>
        public string customerName = "";
                /// <summary>
        /// 新卡ID
        /// </summary>
        public string cardIDNew = "";
        /// <summary>
        /// 新卡号
        /// </summary>
        public string cardCodeNew = "";
        /// <summary>
        /// 储值卡余额
        /// </summary>
        public string flotAmountNew = "";
        /// <summary>
        /// 手机号码
        /// </summary>
        public string phoneNew = "";
        /// <summary>
        /// 客户名称
        /// </summary>
        public string customerNameNew = "";

        /// <summary>
        /// 从设备中读取的储值卡余额
        /// </summary>
        private decimal oldCardMoney = -99;
        /// <summary>
        /// -99 marks "nothing read from the device". Every balance choice checks &gt;= 0 before
        /// trusting the value. DoChange also uses this value as the balance to restore if the
        /// server change fails.
        /// </summary>
        private decimal newCardMoney = -99;
        /// <summary>
        /// 从设备中读取的储值卡号
        /// </summary>
        private string oldCardCode = string.Empty;
        /// <summary>
        /// The code the reader last reported while the new-card box had focus. It is compared with
        /// the box text so a device balance is only used for the card that is actually typed there.
        /// </summary>
        private string newCardCode = string.Empty;
        /// <summary>
        /// The last non-empty code seen by the reader, whatever control had focus. The restore loop
        /// in DoChange waits on it.
        /// </summary>
        private string stringCardCode = string.Empty;

        /// <summary>
        /// Each step depends on the one before it: InitializeComponent must create timer1 and the
        /// text boxes before InitReadEquipment enables the timer and hooks KeyPress on them.
        /// </summary>
        public FormCardChange()
        {
            InitializeComponent();
            // Opens the reader and starts polling while the constructor is still running, so a
            // card already on the reader can be picked up as soon as the form shows.
            InitReadEquipment();
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            // Must run after InitializeComponent, because it hooks TextChanged on the inner
            // TextBox of txtCardCodeNew.
            InitCardCodeControl();
            InitStatus();
            InitReasons();
            // Card code boxes refuse the IME so scanned characters arrive raw. The customer boxes
            // use NoControl so names can still be typed through an IME.
            this.txtCardCodeNew.TextBox.ImeMode = ImeMode.Disable;
            this.txtOldCardCode.TextBox.ImeMode = ImeMode.Disable;
            this.txtCustomer.TextBox.ImeMode = ImeMode.NoControl;
            this.txtCustomerNew.TextBox.ImeMode = ImeMode.NoControl;
            // DoChange reads the same SCardChangeMoblieSendCheck parameter again, so the
            // visibility set here and the check enforced there stay consistent only while the
            // parameter does not change.
            bool isOpen = Tools.GetBoolSysPara("SCardChangeMoblieSendCheck");
            if (isOpen)
            {
                this.controlVerifiCode.AutoCaptionWidth=true;
                this.controlVerifiCode.ShowIcon = true;
                this.controlVerifiCode.EnableControl = "True";
            }
            else
            {
                // When SMS checking is off, the control is hidden. The designer already leaves
                // EnableControl at "False", so the control stays inert.
                this.controlVerifiCode.Visible = false;
            }
        }

        /// <summary>
        /// 初始化控件
        /// </summary>
        private void InitReasons()
        {
            // Builds a table of three reasons whose Value column is int, so the string "1" is
            // converted by the column type. The rows are tied to the combo only through the XML
            // below.
            DataTable dataTable = new DataTable("Reasons");
            dataTable.Columns.Add("Value", typeof(int));
            dataTable.Columns.Add("DisplayValue", typeof(string));
            dataTable.Rows.Add("1", UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0021);
            dataTable.Rows.Add("2", UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0022);
            dataTable.Rows.Add("3", UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0023);

            dataTable.AcceptChanges();

            // The combo is configured from an XML resource through InitControl. DoChange later
            // expects its SelectedItem to be a DataRowView with a "Value" column and falls back to
            // "3" when it is not.
            string strXml = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0024;
            XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.LoadXml(strXml);
            this.cmbReasons.InitControl(xmlDocument.DocumentElement);
        }

        private void InitCardCodeControl()
        {
            // Any edit of the new code, typed or set by the reader, clears the reader-supplied
            // account ID. A hand-typed code is therefore never sent with the SCID of a previously
            // swiped card.
            this.txtCardCodeNew.TextBox.TextChanged += new EventHandler(TextBox_TextChanged);
        }

        private void TextBox_TextChanged(object sender, EventArgs e)
        {
            // ReadCardByEquipment sets the box text first and only then assigns strSCIDNew.
            // Reversing those two steps would let this handler wipe the ID that was just read.
            this.strSCIDNew = string.Empty;
        }

        /// <summary>
        /// 查询
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BtnQuery_Click(object sender, EventArgs e)
        {
            // These locals hold the criteria sent to CardQuery for whichever side is being
            // queried.
            string strCardCode = "";
            string customer = "";
            string strPhone = "";
            string scid = "";
            // Picks the side from the sender's name. btnQueryNew and txtCardCodeNew (the reader
            // passes the text box) contain "New". btnQuery and txtOldCardCode do not. The same
            // test is repeated further down for each result shape.
            if ((sender as Control).Name.IndexOf("New") != -1)
            {
                // The selected ID and code for this side are cleared before querying, so a
                // cancelled or empty result leaves nothing stale behind.
                cardIDNew = "";
                cardCodeNew = "";
                strCardCode = txtCardCodeNew.TextBox.Text.Trim();
                customer = txtCustomerNew.ControlValue;
                strPhone = txtPhoneNew.ControlValue;
                // Sends the account ID the reader stored for the new card, if any. strSCIDNew is
                // kept, so later queries of the same swiped card still send it.
                strSCID = strSCIDNew;
                txtPhone.TextBox.Focus();
            }
            else
            {
                cardID = "";
                cardCode = "";
                strCardCode = txtOldCardCode.TextBox.Text.Trim();
                customer = txtCustomer.ControlValue;
                strPhone = txtPhone.ControlValue;
                // The old-side ID is used once and then cleared. A later old-side query sends an
                // SCID only if the reader sets it again.
                strSCID = strSCIDOld;
                strSCIDOld = string.Empty;
                // Focus jumps to the other side's phone box before the query runs. The result
                // branches below move focus again.
                txtPhoneNew.TextBox.Focus();
            }

            string strMessage = "";
            // CardQuery receives the code, customer, phone and SCID. A non-empty strMessage means
            // the query failed, and nothing else is changed.
            DataTable dataTable = InTerfaceCartSavingOperater.CardQuery(strCardCode, customer, strPhone, ref strMessage,strSCID);
            if (strMessage != "")
            {
                RetailMessageBox.ShowExclamation(strMessage);
                return;
            }
            // With several matches the operator picks one in FormCardSelect. Cancelling leaves
            // this side's ID and code empty, as set above.
            if ((dataTable != null) && (dataTable.Rows.Count > 1))
            {
                FormCardSelect frmSelect = new FormCardSelect(dataTable);
                if (frmSelect.ShowDialog() == DialogResult.OK)
                {
                    if ((sender as Control).Name.IndexOf("New") != -1)
                    {
                        cardIDNew = frmSelect.cardID;
                        cardCodeNew = frmSelect.cardCode;
                        phoneNew = frmSelect.phone;
                        customerNameNew = frmSelect.customerName;
                        // The device balance wins only when the reader read a new card, the
                        // balance is not the -99 mark, the read code equals the queried code, and
                        // AllowUseStoredCardOffLine is on. Example: reader read "A1" holding 50,
                        // box holds "A1", offline allowed: amountNew is 50 whatever flotAmount
                        // says. If the box was edited to "A2", the row's flotAmount is used.
                        if (this.isRead && this.newCardMoney >= 0 && !string.IsNullOrEmpty(newCardCode) && this.newCardCode == strCardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            this.amountNew = Convert.ToDouble(newCardMoney);
                        }
                        else
                        {
                            this.amountNew = Convert.ToDouble(frmSelect.flotAmount);
                        }
                        // scid keeps the picked row's account ID for the SCID rule checked below.
                        this.isStopNew = frmSelect.isStop;
                        scid = frmSelect.scid;

                        // The new card must pass CardPasswordCheck with an empty password and mode
                        // 2. On failure every new-side field is reset and the code box is selected
                        // again for re-entry.
                        if (SavingCardOperator.CardPasswordCheck(this.cardCodeNew, "", 2, ref strMessage))
                        {
                            txtCardCodeNew.ControlValue = cardCodeNew;
                            txtPhoneNew.ControlValue = phoneNew;
                            txtCustomerNew.ControlValue = customerNameNew;
                            btnDoChange.Select();
                            btnDoChange.Focus();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strMessage))
                            {
                                RetailMessageBox.ShowExclamation(strMessage);
                            }
                            cardIDNew = string.Empty;
                            cardCodeNew = string.Empty;
                            phoneNew = string.Empty;
                            customerNameNew = string.Empty;
                            amountNew = 0;
                            isStopNew = false;
                            scid = string.Empty;
                            this.txtCardCodeNew.Select();
                            this.txtCardCodeNew.Focus();
                            this.txtCardCodeNew.TextBox.SelectAll();
                            return;
                        }

                        // Net effect: the pick is rejected only when the card has an SCID, no SCID
                        // came from the reader for this query, and offline use is allowed. In
                        // every other case the values filled in above stay.
                        if (string.IsNullOrEmpty(scid) || (!string.IsNullOrEmpty(scid) && !string.IsNullOrEmpty(strSCID) && SysPara.GetBoolean("AllowUseStoredCardOffLine")))
                        {
                            txtCardCodeNew.ControlValue = cardCodeNew;
                            txtPhoneNew.ControlValue = phoneNew;
                            txtCustomerNew.ControlValue = customerNameNew;
                            btnDoChange.Select();
                            btnDoChange.Focus();
                        }
                        else
                        {
                            if (SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                            {
                                // The card code is formatted into the rejection message, and all
                                // new-side state is reset, so DoChange cannot use the rejected
                                // card.
                                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0025, cardCodeNew));
                                cardIDNew = string.Empty;
                                cardCodeNew = string.Empty;
                                phoneNew = string.Empty;
                                customerNameNew = string.Empty;
                                amountNew = 0;
                                isStopNew = false;
                                scid = string.Empty;
                                this.txtCardCodeNew.Select();
                                this.txtCardCodeNew.Focus();
                                this.txtCardCodeNew.TextBox.SelectAll();
                                return;
                            }
                        }
                    }
                    else
                    {
                        // The old side has no password or SCID check. It only records the pick and
                        // the balance.
                        cardID = frmSelect.cardID;
                        cardCode = frmSelect.cardCode;
                        phone = frmSelect.phone;
                        customerName = frmSelect.customerName;
                        // Same balance rule as for the new card, using the old-card reader values.
                        // Example: reader read old card "B7" holding 12.5 and the box holds "B7":
                        // amount becomes 12.5.
                        if (this.isOldRead && this.oldCardMoney >= 0 && !string.IsNullOrEmpty(oldCardCode) && this.oldCardCode == strCardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            this.amount = Convert.ToDouble(oldCardMoney);
                        }
                        else
                        {
                            this.amount = Convert.ToDouble(frmSelect.flotAmount);
                        }
                        this.isStop = frmSelect.isStop;

                        txtOldCardCode.ControlValue = cardCode;
                        txtPhone.ControlValue = phone;
                        txtCustomer.ControlValue = customerName;
                        // After an old card is found, input moves on to the new card code.
                        txtCardCodeNew.Select();
                        txtCardCodeNew.Focus();
                        txtCardCodeNew.TextBox.SelectAll();
                    }
                }
            }
            else if ((dataTable != null) && (dataTable.Rows.Count == 1))
            {
                if ((sender as Control).Name.IndexOf("New") != -1)
                {
                    // A single match is taken directly from the row's columns, without showing the
                    // selection dialog.
                    cardIDNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardID"]);
                    cardCodeNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardCode"]);
                    phoneNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerPhone"]);
                    customerNameNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerName"]);
                    if (this.isRead && this.newCardMoney >= 0 && !string.IsNullOrEmpty(newCardCode) && this.newCardCode == strCardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        this.amountNew = Convert.ToDouble(newCardMoney);
                    }
                    else
                    {
                        // Without a usable device reading, the balance comes from the row's
                        // flotAmount column.
                        this.amountNew = Tools.GetDblColumnValue(dataTable.Rows[0]["flotAmount"]);
                    }
                    this.isStopNew = Tools.GetBoolColumnValue(dataTable.Rows[0]["fbitIsStop"]);
                    scid = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrSCID"]);
                    // Same password check and reset as in the multi-row branch.
                    if (SavingCardOperator.CardPasswordCheck(this.cardCodeNew, "", 2, ref strMessage))
                    {
                        txtCardCodeNew.ControlValue = cardCodeNew;
                        txtPhoneNew.ControlValue = phoneNew;
                        txtCustomerNew.ControlValue = customerNameNew;
                        btnDoChange.Select();
                        btnDoChange.Focus();
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(strMessage))
                        {
                            RetailMessageBox.ShowExclamation(strMessage);
                        }
                        cardIDNew = string.Empty;
                        cardCodeNew = string.Empty;
                        phoneNew = string.Empty;
                        customerNameNew = string.Empty;
                        amountNew = 0;
                        isStopNew = false;
                        scid = string.Empty;
                        this.txtCardCodeNew.Select();
                        this.txtCardCodeNew.Focus();
                        this.txtCardCodeNew.TextBox.SelectAll();
                        return;
                    }
                    // This condition has no offline test, but the else branch checks offline
                    // itself, so the outcome matches the multi-row branch: rejected only for an
                    // SCID card with no reader SCID while offline use is on.
                    if (string.IsNullOrEmpty(scid) || (!string.IsNullOrEmpty(scid) && !string.IsNullOrEmpty(strSCID)))
                    {
                        txtCardCodeNew.ControlValue = cardCodeNew;
                        txtPhoneNew.ControlValue = phoneNew;
                        txtCustomerNew.ControlValue = customerNameNew;
                        btnDoChange.Select();
                        btnDoChange.Focus();
                    }
                    else
                    {
                        if (SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0025, cardCodeNew));
                            cardIDNew = string.Empty;
                            cardCodeNew = string.Empty;
                            phoneNew = string.Empty;
                            customerNameNew = string.Empty;
                            amountNew = 0;
                            isStopNew = false;
                            scid = string.Empty;
                            this.txtCardCodeNew.Select();
                            this.txtCardCodeNew.Focus();
                            this.txtCardCodeNew.TextBox.SelectAll();
                            return;
                        }
                    }
                }
                else
                {
                    // Old-side single match: copies ID, code, phone and name, then fills the boxes
                    // with the values from the server.
                    cardID = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardID"]);
                    cardCode = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardCode"]);
                    phone = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerPhone"]);
                    customerName = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerName"]);
                    if (this.isOldRead && this.oldCardMoney >= 0 && !string.IsNullOrEmpty(oldCardCode) && this.oldCardCode == strCardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        this.amount = Convert.ToDouble(oldCardMoney);
                    }
                    else
                    {
                        this.amount = Tools.GetDblColumnValue(dataTable.Rows[0]["flotAmount"]);
                    }
                    this.isStop = Tools.GetBoolColumnValue(dataTable.Rows[0]["fbitIsStop"]);
                    txtOldCardCode.ControlValue = cardCode;
                    txtPhone.ControlValue = phone;
                    txtCustomer.ControlValue = customerName;
                    txtCardCodeNew.Select();
                    txtCardCodeNew.Focus();
                    txtCardCodeNew.TextBox.SelectAll();
                }
                
            }
            else
            {
                // No rows, or no table. An informational message is shown and focus returns to the
                // code box of the side that was queried, with its text selected.
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0026);
                if ((sender as Control).Name.IndexOf("New") != -1)
                {
                    this.txtCardCodeNew.Select();
                    this.txtCardCodeNew.Focus();
                    this.txtCardCodeNew.TextBox.SelectAll();
                }
                else
                {
                    this.txtOldCardCode.Select();
                    this.txtOldCardCode.Focus();
                    this.txtOldCardCode.TextBox.SelectAll();
                }
            }
        }

        /// <summary>
        /// 验证旧卡号
        /// </summary>
        /// <returns></returns>
        private bool BeforeDoChangeForOld()
        {
            // Runs the old-card query again just before the change, so the amount and stop flag
            // are current when ChangeCardCode is called.
            string strCardCode = "";
            string customer = "";
            string strPhone = "";
            strCardCode = txtOldCardCode.TextBox.Text.Trim();
            // Phone and customer are sent only when the code box is empty. A typed code alone
            // decides the query.
            if (string.IsNullOrEmpty(strCardCode))
            {
                customer = txtCustomer.ControlValue;
                strPhone = txtPhone.ControlValue;
            }
            // Uses the old-side SCID once and clears it, as BtnQuery_Click does.
            strSCID = strSCIDOld;
            strSCIDOld = string.Empty;
            string strMessage = "";
            DataTable dataTable = InTerfaceCartSavingOperater.CardQuery(strCardCode, customer, strPhone, ref strMessage,strSCID);
            if (strMessage != "")
            {
                RetailMessageBox.ShowExclamation(strMessage);
                return false;
            }
            if ((dataTable != null) && (dataTable.Rows.Count > 1))
            {
                // Several matches: the row must be the one the operator already picked, found by
                // its fchrStoredCardID. Example: a pick of ID "X" needs exactly one row with ID
                // "X". If no pick was made, cardID is empty and matches nothing, so message 0027
                // is shown and false returned.
                DataRow[] drs = dataTable.Select("fchrStoredCardID = '" + cardID + "'");
                if (drs.Length == 1)
                {
                    cardID = Tools.GetStringColumnValue(drs[0]["fchrStoredCardID"]);
                    cardCode = Tools.GetStringColumnValue(drs[0]["fchrStoredCardCode"]);
                    phone = Tools.GetStringColumnValue(drs[0]["fchrCustomerPhone"]);
                    customerName = Tools.GetStringColumnValue(drs[0]["fchrCustomerName"]);
                    // Same device-versus-server balance rule, compared against the code in the
                    // box.
                    if (this.isOldRead && this.oldCardMoney >= 0 && !string.IsNullOrEmpty(oldCardCode) && this.oldCardCode == strCardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        this.amount = Convert.ToDouble(oldCardMoney);
                    }
                    else
                    {
                        this.amount = Tools.GetDblColumnValue(drs[0]["flotAmount"]);
                    }
                    this.isStop = Tools.GetBoolColumnValue(drs[0]["fbitIsStop"]);
                    txtOldCardCode.ControlValue = cardCode;
                    txtPhone.ControlValue = phone;
                    txtCustomer.ControlValue = customerName;
                    this.txtCardCodeNew.Select();
                    this.txtCardCodeNew.Focus();
                    this.txtCardCodeNew.TextBox.SelectAll();
                }
                else
                {
                    // Zero or duplicate matches for the picked ID stop the change.
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0027);
                    return false;
                }
            }
            else if ((dataTable != null) && (dataTable.Rows.Count == 1))
            {
                // A single row overwrites every old-side field. The code in the box is normalised
                // to the code stored on the server.
                cardID = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardID"]);
                cardCode = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardCode"]);
                phone = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerPhone"]);
                customerName = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerName"]);
                if (this.isOldRead && this.oldCardMoney >= 0 && !string.IsNullOrEmpty(oldCardCode) && this.oldCardCode == strCardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                {
                    this.amount = Convert.ToDouble(oldCardMoney);
                }
                else
                {
                    this.amount = Tools.GetDblColumnValue(dataTable.Rows[0]["flotAmount"]);
                }
                this.isStop = Tools.GetBoolColumnValue(dataTable.Rows[0]["fbitIsStop"]);
                txtOldCardCode.ControlValue = cardCode;
                txtPhone.ControlValue = phone;
                txtCustomer.ControlValue = customerName;
                this.txtCardCodeNew.Select();
                this.txtCardCodeNew.Focus();
                this.txtCardCodeNew.TextBox.SelectAll();
            }
            else
            {
                // No match ends validation with focus on the old code box.
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0026);
                this.txtOldCardCode.Select();
                this.txtOldCardCode.Focus();
                this.txtOldCardCode.TextBox.SelectAll();
                return false;
            }
            // Reached only after one row was loaded into the old-side fields.
            return true;
        }

        /// <summary>
        /// 验证新卡号
        /// </summary>
        /// <returns></returns>
        private bool BeforeDoChangeForNew()
        {
            // These locals hide the fields cardCode and phone. The results are written to
            // cardCodeNew and phoneNew, and the old-side fields stay untouched.
            string cardCode = "";
            string customer = "";
            string phone = "";
            string scid = "";
            cardCode = txtCardCodeNew.TextBox.Text.Trim();
            if (string.IsNullOrEmpty(cardCode))
            {
                customer = txtCustomerNew.ControlValue;
                phone = txtPhoneNew.ControlValue;
            }
            // Unlike the old side, strSCIDNew is not cleared here, so a swiped card's ID is still
            // sent on later attempts.
            strSCID = strSCIDNew;
            string strMessage = "";
            DataTable dataTable = InTerfaceCartSavingOperater.CardQuery(cardCode, customer, phone, ref strMessage, strSCID);
            if (strMessage != "")
            {
                RetailMessageBox.ShowExclamation(strMessage);
                return false;
            }
            if ((dataTable != null) && (dataTable.Rows.Count > 1))
            {
                // Several matches must include exactly the row picked earlier, by cardIDNew.
                // Otherwise message 0028 is shown and false returned.
                DataRow[] drs = dataTable.Select("fchrStoredCardID = '" + cardIDNew + "'");
                if (drs.Length == 1)
                {
                    cardIDNew = Tools.GetStringColumnValue(drs[0]["fchrStoredCardID"]);
                    cardCodeNew = Tools.GetStringColumnValue(drs[0]["fchrStoredCardCode"]);
                    phoneNew = Tools.GetStringColumnValue(drs[0]["fchrCustomerPhone"]);
                    customerNameNew = Tools.GetStringColumnValue(drs[0]["fchrCustomerName"]);
                    if (this.isRead && this.newCardMoney >= 0 && !string.IsNullOrEmpty(newCardCode) && this.newCardCode == cardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        this.amountNew = Convert.ToDouble(newCardMoney);
                    }
                    else
                    {
                        this.amountNew = Tools.GetDblColumnValue(drs[0]["flotAmount"]);
                    }
                    this.isStopNew = Tools.GetBoolColumnValue(drs[0]["fbitIsStop"]);
                    scid = Tools.GetStringColumnValue(drs[0]["fchrSCID"]);
                    // The password check repeats at change time, so a card that fails it now
                    // blocks the change even if it passed during the earlier query.
                    if (SavingCardOperator.CardPasswordCheck(this.cardCodeNew, "", 2, ref strMessage))
                    {
                        txtCardCodeNew.ControlValue = cardCodeNew;
                        txtPhoneNew.ControlValue = phoneNew;
                        txtCustomerNew.ControlValue = customerNameNew;
                        btnDoChange.Select();
                        btnDoChange.Focus();
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(strMessage))
                        {
                            RetailMessageBox.ShowExclamation(strMessage);
                        }
                        cardIDNew = string.Empty;
                        cardCodeNew = string.Empty;
                        phoneNew = string.Empty;
                        customerNameNew = string.Empty;
                        amountNew = 0;
                        isStopNew = false;
                        scid = string.Empty;
                        this.txtCardCodeNew.Select();
                        this.txtCardCodeNew.Focus();
                        this.txtCardCodeNew.TextBox.SelectAll();
                        return false;
                    }

                    // Same SCID rule as the query: rejected only when the row has an SCID, the
                    // reader gave none, and offline use is on.
                    if (string.IsNullOrEmpty(scid) || (!string.IsNullOrEmpty(scid) && !string.IsNullOrEmpty(strSCID)))
                    {
                        txtCardCodeNew.ControlValue = cardCodeNew;
                        txtPhoneNew.ControlValue = phoneNew;
                        txtCustomerNew.ControlValue = customerNameNew;
                        btnDoChange.Select();
                        btnDoChange.Focus();
                    }
                    else
                    {
                        if (SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0025, cardCodeNew));
                            cardIDNew = string.Empty;
                            cardCodeNew = string.Empty;
                            phoneNew = string.Empty;
                            customerNameNew = string.Empty;
                            amountNew = 0;
                            isStopNew = false;
                            scid = string.Empty;
                            this.txtCardCodeNew.Select();
                            this.txtCardCodeNew.Focus();
                            this.txtCardCodeNew.TextBox.SelectAll();
                            return false;
                        }
                    }
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0028);
                    return false;
                }
            }
            else if ((dataTable != null) && (dataTable.Rows.Count == 1))
            {
                // A single match overwrites every new-side field before the checks that may still
                // reset them.
                cardIDNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardID"]);
                cardCodeNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrStoredCardCode"]);
                phoneNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerPhone"]);
                customerNameNew = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrCustomerName"]);
                if (this.isRead && this.newCardMoney >= 0 && !string.IsNullOrEmpty(newCardCode) && this.newCardCode == cardCode && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                {
                    this.amountNew = Convert.ToDouble(newCardMoney);
                }
                else
                {
                    this.amountNew = Tools.GetDblColumnValue(dataTable.Rows[0]["flotAmount"]);
                }
                this.isStopNew = Tools.GetBoolColumnValue(dataTable.Rows[0]["fbitIsStop"]);
                scid = Tools.GetStringColumnValue(dataTable.Rows[0]["fchrSCID"]);
                // On a failed password check all new-side state is cleared, and the caller aborts
                // because false is returned.
                if (SavingCardOperator.CardPasswordCheck(this.cardCodeNew, "", 2, ref strMessage))
                {
                    txtCardCodeNew.ControlValue = cardCodeNew;
                    txtPhoneNew.ControlValue = phoneNew;
                    txtCustomerNew.ControlValue = customerNameNew;
                    btnDoChange.Select();
                    btnDoChange.Focus();
                }
                else
                {
                    if (!string.IsNullOrEmpty(strMessage))
                    {
                        RetailMessageBox.ShowExclamation(strMessage);
                    }
                    cardIDNew = string.Empty;
                    cardCodeNew = string.Empty;
                    phoneNew = string.Empty;
                    customerNameNew = string.Empty;
                    amountNew = 0;
                    isStopNew = false;
                    scid = string.Empty;
                    this.txtCardCodeNew.Select();
                    this.txtCardCodeNew.Focus();
                    this.txtCardCodeNew.TextBox.SelectAll();
                    return false;
                }

                // Same SCID rule as in the multi-row branch above.
                if (string.IsNullOrEmpty(scid) || (!string.IsNullOrEmpty(scid) && !string.IsNullOrEmpty(strSCID)))
                {
                    txtCardCodeNew.ControlValue = cardCodeNew;
                    txtPhoneNew.ControlValue = phoneNew;
                    txtCustomerNew.ControlValue = customerNameNew;
                    btnDoChange.Select();
                    btnDoChange.Focus();
                }
                else
                {
                    if (SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0025, cardCodeNew));
                        cardIDNew = string.Empty;
                        cardCodeNew = string.Empty;
                        phoneNew = string.Empty;
                        customerNameNew = string.Empty;
                        amountNew = 0;
                        isStopNew = false;
                        scid = string.Empty;
                        this.txtCardCodeNew.Select();
                        this.txtCardCodeNew.Focus();
                        this.txtCardCodeNew.TextBox.SelectAll();
                        return false;
                    }
                }
            }
            else
            {
                // No match for the new card ends validation with focus on the new code box.
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0026);
                this.txtCardCodeNew.Select();
                this.txtCardCodeNew.Focus();
                this.txtCardCodeNew.TextBox.SelectAll();
                return false;
            }
            // True only when a new-side row was loaded and passed both checks.
            return true;
        }

        /// <summary>
        /// 弹出消息框
        /// </summary>
        /// <param name="message"></param>
        /// <param name="titile"></param>
        /// <returns></returns>
        public DialogResult MessageClert(string message, string titile)
        {
            // Shows a plain Yes/No question box and returns the button pressed.
            return MessageBox.Show(message, titile, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }

        /// <summary>
        /// 换卡
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnDoChange_Click(object sender, EventArgs e)
        {
            // The button and F4 both lead here through PerformClick.
            DoChange();
        }

        /// <summary>
        /// 换卡
        /// </summary>
        private void DoChange()
        {

            // Validates the old card first, then the new one. Each method shows its own message,
            // so a false result needs no further message here.
            if (!BeforeDoChangeForOld())//验证旧卡号
            {
                return;
            }
            if (!BeforeDoChangeForNew())//验证新卡号
            {
                return;
            }

            // A card with a code but no ID uses its code as its ID. Example: cardID "" with
            // cardCode "C9" gives cardID "C9".
            if (string.IsNullOrEmpty(cardID) && !string.IsNullOrEmpty(cardCode))
            {
                cardID = cardCode;
            }
            if (string.IsNullOrEmpty(cardIDNew) && !string.IsNullOrEmpty(cardCodeNew))
            {
                cardIDNew = cardCodeNew;
            }

            // Both IDs must exist after that fallback.
            if (string.IsNullOrEmpty(cardID))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0029);
                return;
            }
            if (string.IsNullOrEmpty(cardIDNew))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0030);
                return;
            }

            // Both codes must pass IsNumbOrChart, the same character test used on keystrokes.
            if (!BusinesOperate.IsNumbOrChart(cardCode))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0031);
                return;
            }
            if (!BusinesOperate.IsNumbOrChart(cardCodeNew))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0032);
                return;
            }
            // IDs are compared after the fallback, so two ID-less cards that share a code are also
            // refused.
            if (cardID == cardIDNew)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0033);
                return;
            }
            // A reason must show in the combo text before anything is written.
            if (cmbReasons.ComboBox.Text.Length <= 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0034);
                return;
            }
            //是否需要手机短信验证储值卡
            bool isOpen = Tools.GetBoolSysPara("SCardChangeMoblieSendCheck");
            // The checks run in this order: a code was typed, a code was sent (VerifiPhone is set
            // only by controlVerifiCode_onClick), the old-side phone still equals the phone it was
            // sent to, and the typed code equals the one the service returned.
            if (isOpen)
            {
                if (controlVerifiCode.ControlValue.ToString().Equals(""))
                {
                    RetailMessageBox.ShowWarning("请输入短信验证码！");
                    this.controlVerifiCode.SetFocus();
                    return;
                }
                if (controlVerifiCode.VerifiPhone.ToString() == "")
                {
                    RetailMessageBox.ShowWarning("请先发送手机短信验证码！");
                    this.txtPhone.SetFocus();
                    return;
                }
                if (controlVerifiCode.VerifiPhone.ToString() != txtPhone.ControlValue)
                {
                    RetailMessageBox.ShowWarning("手机号发生变化，与验证的手机号不一致！");
                    this.txtPhone.SetFocus();
                    return;
                }
                if (controlVerifiCode.VerificationCode.ToString() != controlVerifiCode.ControlValue.ToString())
                {
                    RetailMessageBox.ShowWarning("您输入的验证码错误，请重新输入！");
                    this.controlVerifiCode.SetFocus();
                    return;
                }
            }

            string strMessage = "";
            // Declining clears both IDs and codes but leaves the boxes filled. The next attempt
            // queries again, and a multi-row match then needs a fresh pick, because cardID is
            // empty.
            if (DialogResult.Yes != RetailMessageBox.ShowQuestion(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0035))
            {
                cardID = string.Empty;
                cardIDNew = string.Empty;
                cardCode = string.Empty;
                cardCodeNew = string.Empty;
                this.txtCardCodeNew.Select();
                this.txtCardCodeNew.Focus();
                this.txtCardCodeNew.TextBox.SelectAll();
                return;
            }
            // A stopped old card needs a second confirmation that names its code. Declining this
            // one keeps the IDs.
            if (this.isStop && DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0036, this.cardCode)))
            {
                return;
            }

            string userName = Tools.GetStringSysPara("操作员名称");
            DataRowView drv = this.cmbReasons.ComboBox.SelectedItem as DataRowView;
            // Without a selected DataRowView the reason defaults to "3", the last value
            // InitReasons lists.
            string strReasonID = "3";
            if (drv != null)
            {
                strReasonID = drv["Value"].ToString();
            }
            // The server must be reachable before the card is written, so an offline terminal
            // never changes the card without the matching server call.
            if (!BusinessHelper.IsConnecttion())
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0037);
                this.txtCardCodeNew.Select();
                this.txtCardCodeNew.Focus();
                this.txtCardCodeNew.TextBox.SelectAll();
                return;
            }
            // Captures the device balance read earlier, before any write, so it can be restored if
            // the server change fails.
            decimal money = newCardMoney;
            // The card is written only when a reader exists, the new card was read from it, and
            // the box still holds exactly that code.
            if (Icardcom != null && isRead && !string.IsNullOrEmpty(newCardCode) && this.newCardCode == this.txtCardCodeNew.TextBox.Text.Trim())
            {
                if (Icardcom.CanWrite)
                {
                    if (!SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        // With offline use off the card is written with -1. A failed write clears
                        // isRead and aborts before the server is called.
                        if (!WriteCard(-1))
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0039);
                            this.isRead = false;
                            return;
                        }
                    }
                    else
                    {
                        // With offline use on the new card receives both balances added together.
                        // Example: amount 30 and amountNew 20 write 50.
                        if (!WriteCard(Convert.ToDecimal(this.amount + this.amountNew)))
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0039);
                            this.isRead = false;
                            return;
                        }
                        // The beep confirms a successful write to the operator.
                        Icardcom.Equipmentbeep(10);
                    }
                }
                else
                {
                    // A reader that cannot write stops the change only when offline use is on.
                    // Otherwise the server change goes ahead without writing the card.
                    if (SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0025, cardCodeNew));
                        this.txtCardCodeNew.Select();
                        this.txtCardCodeNew.Focus();
                        this.txtCardCodeNew.TextBox.SelectAll();
                        return;
                    }
                }
            }
            // Sends store ID, both IDs, both codes, reason, operator name and both balances as
            // strings. strMessage carries the server's error text.
            bool b = InTerfaceCartSavingOperater.ChangeCardCode(Tools.GetStringSysPara("StoreID"), this.cardID, this.cardIDNew, this.cardCode, this.cardCodeNew, strReasonID, userName, amount.ToString(), amountNew.ToString(), ref strMessage);
            if (!b)
            {
                RetailMessageBox.ShowWarning(strMessage);
                // After a server failure, a card that was written on the reader is put back to its
                // previous state.
                if (Icardcom != null && isRead && !string.IsNullOrEmpty(newCardCode) && this.newCardCode == this.txtCardCodeNew.TextBox.Text.Trim())
                {
                    // Repeats the prompt until the reader can write and stringCardCode, which only
                    // ReadCardByEquipment sets, equals the new card's code. With offline use off
                    // it leaves at once.
                    while (!Icardcom.CanWrite || (Icardcom.CanWrite && this.stringCardCode != this.newCardCode))
                    {
                        if (!SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            break;
                        }
                        RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0211, this.cardCodeNew));
                    }
                    // Restores the same way it wrote: -1 when offline use is off, otherwise the
                    // device balance captured before the write.
                    if (Icardcom.CanWrite)
                    {
                        if (!SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            if (!WriteCard(-1))
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0039);
                                this.isRead = false;
                                return;
                            }
                        }
                        else
                        {
                            if (!WriteCard(Convert.ToDecimal(money)))
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0039);
                                this.isRead = false;
                                return;
                            }
                            Icardcom.Equipmentbeep(10);
                        }
                    }
                    // The change is reported as failed even after a successful restore, and the
                    // entered values stay for another try.
                    RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0212);
                    return;
                }
            }
            else
            {
                // When stored cards double as VIP cards, the VIP records are moved to the new
                // code. The codes are passed, not the IDs.
                if (SysPara.GetBoolean("StoredCardAsVIPCard"))
                {
                    if (!UpdateVIPInfo(cardCode, cardCodeNew))
                    {
                        // A failed VIP update is reported after the server change has already
                        // succeeded. The form state is kept, apart from isRead.
                        RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0038);
                        this.isRead = false;
                        return;
                    }
                }
                // Success: every card field, balance, stop flag and text box on both sides is
                // reset. Device balances go back to the -99 mark, and read flags are cleared, so
                // the next change starts fresh.
                RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0040, this.cardCode, this.cardCodeNew));
                this.cardIDNew = "";
                this.cardCodeNew = "";
                this.phoneNew = "";
                this.customerNameNew = "";
                this.amountNew = 0;
                this.isStopNew = false;
                this.txtCardCodeNew.ControlValue = "";
                this.txtPhoneNew.ControlValue = "";
                this.txtCustomerNew.ControlValue = "";
                this.cardID = "";
                this.cardCode = "";
                this.phone = "";
                this.customerName = "";
                this.amount = 0;
                this.isStop = false;
                this.txtOldCardCode.ControlValue = "";
                this.txtPhone.ControlValue = "";
                this.txtCustomer.ControlValue = "";
                oldCardMoney = -99;
                newCardMoney = -99;
                this.isOldRead = false;
                this.isRead = false;
            }
        }

        /// <summary>
        /// VIP卡更新
        /// </summary>
        /// <param name="oldCardID"></param>
        /// <param name="newCardID"></param>
        private bool UpdateVIPInfo(string oldCardID, string newCardID)
        {
            // Finds VipConsumer rows whose fchrVipCards text contains the old code anywhere, and
            // takes only the first row.
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT fchrvipconsumerid,fchrVipCards FROM dbo.VipConsumer WITH(NOLOCK) WHERE fchrVipCards LIKE '%" + EscapeSqlValue(oldCardID) + "%'");
            if (dt != null && dt.Rows.Count > 0)
            {
                string fchrvipconsumerid = Tools.GetStringColumnValue(dt.Rows[0]["fchrvipconsumerid"]);
                string fchrVipCards = Tools.GetStringColumnValue(dt.Rows[0]["fchrVipCards"]);
                // Replaces every occurrence of the old code in the stored card list. Example:
                // "C100,C200" with old "C100" and new "C300" becomes "C300,C200".
                string vipCards = fchrVipCards.Replace(oldCardID, newCardID);
                // One batch: writes the new card list, detaches the old code in VipCodeCollate,
                // and attaches the new code to the same consumer.
                string strCommandText = string.Format(@"UPDATE VipConsumer SET fchrVipCards = '{0}' WHERE fchrvipconsumerid = '{1}';
                                             UPDATE dbo.VipCodeCollate SET fchrvipconsumerid = NULL WHERE fchrVipCode = '{2}';
                                             UPDATE dbo.VipCodeCollate SET fchrvipconsumerid = '{1}' WHERE fchrVipCode = '{3}';", EscapeSqlValue(vipCards), EscapeSqlValue(fchrvipconsumerid), EscapeSqlValue(oldCardID), EscapeSqlValue(newCardID));
                int i = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, System.Data.CommandType.Text, strCommandText);
                // A non-positive affected count from the batch counts as failure.
                if (i <= 0)
                {
                    return false;
                }

            }
            // Also returns true when no VIP record holds the old code, so a card with no VIP link
            // does not block the change.
            return true;
        }

        private static string EscapeSqlValue(string value)
        {
            // Null is returned unchanged.
            if (value == null)
            {
                return value;
            }
            // Doubles each single quote so the value stays inside the quoted SQL literals it is
            // placed in. Example: O'Neil becomes O''Neil.
            return value.Replace("'", "''");
        }

        /// <summary>
        /// 退出
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
            this.Dispose();
        }

        private void ClearValue()
        {
            // Empties the old code box and moves focus to it.
            this.txtOldCardCode.TextBox.Text = "";
            this.txtOldCardCode.TextBox.Focus();

            // Resets the SMS control: typed code, target phone, returned code and its second
            // counter of 0. DoChange's SMS checks then need a new send.
            this.controlVerifiCode.ControlValue = "";
            this.controlVerifiCode.VerifiPhone = "";
            this.controlVerifiCode.VerificationCode = "";
            this.controlVerifiCode.second = 0;
        }

        #region 状态栏处理
        private void InitStatus()
        {
            // Each status label is filled from a formatted resource string and a system parameter:
            // shift, operator, store type. The network label uses a fixed resource text.
            this.staSquad.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0041, Tools.GetStringSysPara("班次名称"));
            this.staOpertor.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0043, Tools.GetStringSysPara("操作员名称"));
            this.staStoreType.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0044, Tools.GetStringSysPara("StoreType"));
            this.staNetwork.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0045, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0046);
            // Puts the first input on the old card code.
            this.txtOldCardCode.Select();
        }
        #endregion

        private Color GetColorFromString(string colorValue)
        {
            // Empty text gives Transparent. Text without a comma is taken as a color name.
            if (colorValue.Length == 0)
            {
                return Color.Transparent;
            }
            if (colorValue.IndexOf(',') == -1)
            {
                return Color.FromName(colorValue);
            }
            // Exactly three comma-separated parts are read as red, green and blue. Example:
            // "255,0,0" gives red, and "1,2" gives Transparent. Int32.Parse throws on a part that
            // is not a number.
            String[] colors = colorValue.Split(',');
            if (colors.Length == 3)
            {
                return Color.FromArgb(Int32.Parse(colors[0]), Int32.Parse(colors[1]), Int32.Parse(colors[2]));
            }
            return Color.Transparent;
        }

        protected override bool ProcessCmdKey(ref System.Windows.Forms.Message msg, System.Windows.Forms.Keys keyData)
        {
            // Esc, F2, F3 and F4 click the matching buttons, so shortcuts and mouse clicks share
            // one path.
            switch (keyData)
            {
                case Keys.Escape:
                    this.btnClose.PerformClick();
                    break;
                case Keys.F2:
                    this.btnQuery.PerformClick();
                    break;
                case Keys.F3:
                    this.btnQueryNew.PerformClick();
                    break;
                case Keys.F4:
                    this.btnDoChange.PerformClick();
                    break;
                default:
                    break;
            }
            // The base result is returned, so these keys are not marked handled here and normal
            // processing still sees them.
            return base.ProcessCmdKey(ref msg, keyData);
        }

        private void ShowDisplay(int state)
        {
        }

        #region 设备参数设置

        private ILineDisplayControlExt disPlayControl;
        private bool isok = false;
        private UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory cardcom;
        /// <summary>
        /// Stays null if InitReadEquipment failed before GetInstance returned, so every use first
        /// checks for null.
        /// </summary>
        private UFIDA.Retail.ReadCardEquipment.IReadCardBase Icardcom;
        /// <summary>
        /// True once OpenEquipment succeeds. ReadCardByEquipment clears it when a read takes too
        /// long, which moves polling to the keyboard path.
        /// </summary>
        private bool isopenReadEquipment = false;
        /// <summary>
        /// Guards against overlapping reads. Tick starts a read only while this is true, and the
        /// read sets it back at its end. Ticks that arrive during a prompt shown inside a read are
        /// ignored.
        /// </summary>
        private bool TimerTranFlag = false;
        /// <summary>
        /// Set when the reader filled the new-card box. It gates the use of newCardMoney and any
        /// write to the card.
        /// </summary>
        private bool isRead = false;
        /// <summary>
        /// Old-card balance sent to ChangeCardCode. It comes from the server row or the device, by
        /// the rule in the query methods.
        /// </summary>
        public double amount = 0;
        public bool isStop = false;
        public double amountNew = 0;
        public bool isStopNew = false;
        /// <summary>
        /// Set when the reader filled the old-card box. It gates the use of oldCardMoney.
        /// </summary>
        private bool isOldRead = false;
        private void frmDeposit_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closes the devices only if they were opened, and ignores errors from closing, so
            // closing the form cannot fail here.
            if (Icardcom != null)
            {
                try
                {
                    if (isopenReadEquipment)
                    {
                        Icardcom.CloseAllEuipment();
                    }
                }
                catch
                {
                }
            }
            // Stops polling so no tick can touch the reader after it has been closed.
            timer1.Enabled = false;
        }

        private void frmDeposit_Load(object sender, EventArgs e)
        {
           // Replaces the designer captions with resource text. The designer values show only
           // until Load runs.
           ApplyUIText();
        }

        #region 刷卡设备和打开钱箱
        private string fchrRetailVouchID = "";

        /// <summary>
        /// 获取设备信息
        /// </summary>
        public void InitReadEquipment()
        {
            try
            {
                // The factory chooses the reader implementation. OpenEquipment reports whether the
                // device is usable.
                this.cardcom = new ReadCardBaseFactory();
                this.Icardcom = cardcom.GetInstance();
                this.isopenReadEquipment = this.Icardcom.OpenEquipment();
                if (this.isopenReadEquipment)
                {
                    timer1.Enabled = true;
                    TimerTranFlag = true;
                }
                // Without a running timer, and unless StoredCardMode is "3", GetReadConfig loads
                // the interval and minimum length used to recognise keyboard swipes.
                // OnlyWriteByInPutRate is then cleared to turn that path on.
                if (!timer1.Enabled && Tools.GetStringSysPara("StoredCardMode") != "3")
                {
                    businesOperate.GetReadConfig();
                    this.txtOldCardCode.TextBox.BackColor = SystemColors.Control;
                    this.OnlyWriteByInPutRate = false;
                }
                // An empty ContextMenu replaces the default text box menu on both card boxes,
                // removing its paste entry. The KeyPress filter below handles typed input.
                this.txtOldCardCode.TextBox.ContextMenu = new ContextMenu();
                this.txtOldCardCode.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
                this.txtCardCodeNew.TextBox.ContextMenu = new ContextMenu();
                this.txtCardCodeNew.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
            }
            catch
            {
            }
        }


        private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Each keystroke is allowed unless one of the checks below rejects it.
            e.Handled = false;
            // In mode "1", the first keystroke starts the timer, so the burst can be measured over
            // one interval.
            if (Tools.GetStringSysPara("StoredCardMode") == "1")
            {
                StartTime();
                // Backspace passes through without being added to the buffer.
                if (e.KeyChar.ToString() == "\b")
                {
                    return;
                }
                // Enter passes through once something is buffered. With an empty buffer it falls
                // to the block below, which also allows it.
                if (e.KeyChar.ToString() == "\r" && pressTempString != "")
                {
                    return;
                }
                // Letters and digits are added to the buffer. Other characters are rejected.
                if (BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    if (string.IsNullOrEmpty(pressTempString.Trim()))
                    {
                        pressTempString = e.KeyChar.ToString();
                    }
                    else
                    {
                        pressTempString += e.KeyChar.ToString();
                    }
                }
                else
                {
                    e.Handled = true;
                }
                
            }
            {
                // This block runs in every mode once the checks above have not returned. It allows
                // Enter and backspace and rejects any other non-alphanumeric key.
                if (e.KeyChar.ToString() == "\r" || e.KeyChar.ToString()=="\b")
                {
                    return;
                }
                if (!BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    e.Handled = true;
                }
            } 
        }
       
        #endregion

        #region 设置读取储值卡定时器并开启
        /// <summary>
        /// 设置读取储值卡定时器并开启
        /// </summary>
        public void StartTime()
        {
            // A running timer is left alone, so a burst of keystrokes does not keep resetting the
            // interval.
            if (this.timer1.Enabled)
            {
                return;
            }
            timer1.Enabled = true;
            TimerTranFlag = true;
            // Replaces the designer's 500 ms with the configured interval. This value decides how
            // long a swipe burst may take.
            this.timer1.Interval = businesOperate.TimeInterval;
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            // The flag is lowered before reading, so a tick that fires during a prompt inside the
            // read does nothing.
            if (TimerTranFlag)
            {
                TimerTranFlag = false;
                ReadCardByEquipment();
            }
        }

        #region 读取储值卡金额
        /// <summary>
        /// 如果有读卡设备时，从刷卡设备中读取储值卡
        /// </summary>
        private void ReadCardByEquipment()
        {
            if (this.isopenReadEquipment)
            {
                if (Icardcom != null)
                {
                    DateTime starTime = System.DateTime.Now;
                    string cardCode = string.Empty;
                    // Fills the shared strSCID and the code. Any SCID from the reader lands in
                    // strSCID first and is then copied to the side that has focus.
                    Icardcom.GetStoredCardNum(ref strSCID, ref cardCode);
                    DateTime overTime = System.DateTime.Now;
                    if (!string.IsNullOrEmpty(cardCode))
                    {
                        // Recorded even when neither box has focus, so the restore loop in
                        // DoChange can see the card.
                        stringCardCode = cardCode;
                        if (this.txtOldCardCode.TextBox.Focused)
                        {
                            // The old box is refreshed only when the code changes. Balance and
                            // SCID are read once for each new card.
                            if (cardCode != this.txtOldCardCode.TextBox.Text)
                            {
                                Icardcom.Equipmentbeep(10);           
                                this.txtOldCardCode.TextBox.Text = cardCode;
                                strSCIDOld = strSCID;
                                this.isOldRead = true;
                                this.oldCardCode = cardCode;
                                // Caches the on-card balance. The query methods use it instead of
                                // the server value when offline use is allowed.
                                this.oldCardMoney = Icardcom.GetStoredCardMoney();

                                
                            }

                        }
                        else if (this.txtCardCodeNew.TextBox.Focused)
                        {
                            // For the new box only the beep depends on a change. Text, SCID and
                            // balance are refreshed on every tick while a card is on the reader.
                            if (cardCode != this.txtCardCodeNew.TextBox.Text)
                            {
                                Icardcom.Equipmentbeep(10);
                            }
                            // Setting the text first lets TextBox_TextChanged clear strSCIDNew,
                            // and the next line then stores the fresh ID.
                            this.txtCardCodeNew.TextBox.Text = cardCode;
                            strSCIDNew = strSCID; 
                            this.isRead = true;
                            this.newCardCode = cardCode;
                            this.newCardMoney = Icardcom.GetStoredCardMoney();

                            
                        }
                            
                    }
                    else
                    {
                        // Elapsed time is taken from the minute and second fields separately.
                        // Example: a read from 10:00:05 to 10:00:09 gives seconds 4, which exceeds
                        // 2.
                        int mins = overTime.Minute - starTime.Minute;
                        int seconds = overTime.Second - starTime.Second;
                        if (seconds > 2 || mins > 1)
                        {
                            // A slow empty read turns off reader polling. Answering Yes also stops
                            // the timer. Otherwise later ticks take the keyboard path.
                            isopenReadEquipment = false;
                            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047, MessageBoxDefaultButton.Button1))
                            {
                                timer1.Enabled = false;
                            }
                        }
                    }
                }
                // Re-arms the tick guard after every reader attempt, including the one that just
                // turned the reader off.
                TimerTranFlag = true;
            }
            else
            {
                if (!OnlyWriteByInPutRate)
                {
                    // A buffer of at least MaxReadLength characters within one interval counts as
                    // a swipe. Example: with MaxReadLength 8, ten fast characters start a query
                    // and three are discarded.
                    if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= businesOperate.MaxReadLength)
                    {
                        if (this.txtOldCardCode.TextBox.Focused)
                        {
                            this.txtOldCardCode.TextBox.Text = pressTempString.Trim();
                            // The text box is passed as sender. Its name decides the side in
                            // BtnQuery_Click: "txtCardCodeNew" contains "New", and
                            // "txtOldCardCode" does not.
                            BtnQuery_Click(this.txtOldCardCode, null);
                        }
                        else if (this.txtCardCodeNew.TextBox.Focused)
                        {
                            this.txtCardCodeNew.TextBox.Text = pressTempString.Trim();
                            BtnQuery_Click(this.txtCardCodeNew, null);
                        }
                    }
                    // The buffer is cleared and the timer stopped after each keyboard-path tick.
                    // The next keystroke restarts both through StartTime.
                    pressTempString = "";

                    timer1.Enabled = false;
                }
            }
        }
        #endregion
        #region 写储值卡金额
        private bool WriteCard(decimal money)
        {
            // Only an opened reader can write. Otherwise the result is false and no message is
            // shown.
            if (isopenReadEquipment && Icardcom != null)
            {
                string scid = string.Empty;
                string cardCode = string.Empty;
                // Reads the card that is on the reader now. It must be present and match
                // cardCodeNew, so a card swapped after the query is never written.
                Icardcom.GetStoredCardNum(ref scid, ref cardCode);
                if (string.IsNullOrEmpty(cardCode))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0048);
                    return false;
                }
                if (cardCode != cardCodeNew)
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0049, cardCodeNew));
                    return false;
                }
                if (Icardcom.CanWrite)
                {
                    // A failed SetStoredCardMoney shows 0050 and falls through to return false.
                    if (Icardcom.SetStoredCardMoney(money) == false)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0050);
                    }
                    else
                    {
                        return true;
                    }
                }
                else
                {
                    // A reader that cannot write gives false with its own message.
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0051);
                    return false;
                }
            }
            return false;
        }
        #endregion

        #region 打开钱箱
        /// <summary>
        /// 打开钱箱
        /// </summary>
        public void OpenDrawer()
        {
            try
            {
                // Uses whatever cash drawer DeviceManager provides. It does nothing when there is
                // none, and errors are ignored.
                ICashDrawerControl cashDrawer = DeviceManager.getCashDrawer();
                if (cashDrawer != null)
                {
                    cashDrawer.openDrawer();
                }
            }
            catch
            {
            }
        }
        #endregion

        #endregion

        #endregion
        private void txt_KeyDown(object sender,int iType)
        {
            ExTextBox exText = sender as ExTextBox;
            // Acts only when the box has text. Empty boxes leave focus where it is.
            if (exText != null && exText.TextBox.TextLength > 0)
            {
                // iType 0 comes from the new-side boxes and focuses btnQueryNew. Any other value
                // focuses btnQuery. Focus moves, but no query is run.
                if (iType == 0)
                {
                    this.btnQueryNew.Select();
                    this.btnQueryNew.Focus();
                }
                else
                {
                    this.btnQuery.Select();
                    this.btnQuery.Focus();
                }
            }
        }
        /// <summary>
        /// Wired by the designer to the old code, phone and customer boxes. Enter moves focus to
        /// btnQuery.
        /// </summary>
        private void txtOld_KeyDown(object sender, gerenalEventAgrs e)
        {
            KeyEventArgs keyEvent = e.SourceArgs as KeyEventArgs;
            if (keyEvent != null)
            {
                if (keyEvent.KeyCode == Keys.Return)
                {

                    txt_KeyDown(sender,1);
                }
            }
        }
        /// <summary>
        /// Wired to the new code, phone and customer boxes. Enter moves focus to btnQueryNew.
        /// </summary>
        private void txtNew_KeyDown(object sender, gerenalEventAgrs e)
        {

            KeyEventArgs keyEvent = e.SourceArgs as KeyEventArgs;
            if (keyEvent != null)
            {
                if (keyEvent.KeyCode == Keys.Return)
                {

                    txt_KeyDown(sender, 0);
                }
            }
        }

        private void txtPhone_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// 请求验证
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void controlVerifiCode_onClick(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
            try
            {
                string code = "";
                // The code is always sent to the old-side phone, the same phone DoChange later
                // compares with VerifiPhone.
                if (string.IsNullOrEmpty(this.txtPhone.ControlValue))
                {
                    UFIDA.Retail.Common.RetailMessageBox.ShowWarning("请先输入移动电话号码。");
                    this.controlVerifiCode.IsSendOver = false;
                    this.txtPhone.SetFocus();
                    return;
                }
                string phone = this.txtPhone.ControlValue;
                // On success the returned code and the phone are stored on the control, and
                // DoChange checks against them. On a false result nothing changes.
                if (VIPOnlineOperater.GetVerifiCodeToPhone(phone, "3", ref code))
                {
                    this.controlVerifiCode.IsSendOver = true;
                    this.controlVerifiCode.VerificationCode = code;
                    this.controlVerifiCode.VerifiPhone = phone;
                }
            }
            catch (Exception ex)
            {
                // Service errors are shown to the operator instead of leaving the click handler.
                RetailMessageBox.ShowException(ex.Message);
            }

        }

        private void ApplyUIText()
        {
            // Every caption, tooltip and button text is taken from resources, replacing the
            // designer's fixed text.
            this.labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_labRealMoneyValue_Text;
            this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_labRealMoneyText_Text;
            this.labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_labEffectMoneyValue_Text;
            this.myStatus.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_myStatus_Text;
            this.btnClose.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_btnClose_Text;
            this.btnDoChange.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_btnDoChange_Text;
            this.txtOldCardCode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtOldCardCode_Caption;
            this.txtOldCardCode.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtOldCardCode_ToolTips;
            this.txtPhone.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtPhone_Caption;
            this.txtPhone.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtPhone_ToolTips;
            this.txtCustomer.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtCustomer_Caption;
            this.txtCustomer.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtCustomer_ToolTips;
            this.txtCardCodeNew.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtCardCodeNew_Caption;
            this.txtCardCodeNew.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtCardCodeNew_ToolTips;
            this.btnQuery.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_btnQuery_Text;
            this.cmbReasons.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_cmbReasons_Caption;
            this.cmbReasons.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_cmbReasons_ToolTips;
            this.txtPhoneNew.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtPhoneNew_Caption;
            this.txtPhoneNew.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtPhoneNew_ToolTips;
            this.txtCustomerNew.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtCustomerNew_Caption;
            this.txtCustomerNew.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_txtCustomerNew_ToolTips;
            this.btnQueryNew.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_btnQueryNew_Text;
            this.label1.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_label1_Text;
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormCardChange_Text;
        }
    }
}
