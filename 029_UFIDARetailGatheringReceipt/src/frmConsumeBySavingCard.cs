/*
 * Takes stored-value card payments for one sale or refund in a modal dialog. Card numbers arrive
 * from three places: a card reader polled by timer1, keys typed or scanned into txt_cardcode, or a
 * payment code looked up through txtGatheringCode. Reader and keyed numbers go through
 * SetValueAndValid, which checks for duplicates, online or offline state and an optional password.
 * Payment-code rows and a preset ylCashCode skip that step and take their balances from the
 * lookup. RowAddInfo and FloatMoneyAuth size the amount, AddNewRow appends it to the
 * SavingcardInfo table behind datavgrid, and GetSumValue totals the amounts and recomputes each
 * row's discount share. btnOK_Click checks every row, stores the total in ConsumeSum and closes
 * with DialogResult.OK.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using System.IO;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.business;


namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// The parameterless constructor leaves frmPay null and skips InitReadEquipment, but
    /// frmConsumeBySavingCard_Shown calls InitStyle, which reads frmPay. Of the three constructors,
    /// only the two-argument one fills every field the Shown handler uses.
    /// </summary>
    public class frmConsumeBySavingCard : Form
    {
        #region Fields (25)
        /// <summary>
        /// FormPay 会员卡号
        /// </summary>
        public string VipCardCode { get { return vipCardCode; } set { vipCardCode = value; } }
        /// <summary>
        /// Backing field for VipCardCode. The Shown handler puts it into the card box and submits
        /// it, but only when StoredCardAsVIPCard is on, StoredCardMode is "2" and no payment code
        /// was passed in ylCashCode.
        /// </summary>
        private string vipCardCode;
        /// <summary>
        /// Read in the Load handler. A non-empty cashCode adds a row straight from its mobilePhone
        /// and balance fields without calling the backend. An 18-character cashCode with UEServer
        /// on brings txtGatheringCode to the front. The Shown handler prefills the VIP card only
        /// when cashCode is empty.
        /// </summary>
        public YLCashCode ylCashCode = new YLCashCode();//云联收款码信息类，用以传递付款码对应值。
        /// <summary>
        /// Set true around each backend call in SetValueAndValid and OprateAfterGatheringCode.
        /// While it is set, ReadCardByEquipment returns at once, and both Leave handlers ignore
        /// focus changes, so no second card is submitted while a reply is pending.
        /// </summary>
        private bool isBackSystemRunning = false;  //判断后台系统是否运行
        /// <summary>
        /// Reset to -1 at the start of every reader pass and overwritten only when the reader
        /// returns a chip ID. -1 therefore means no balance was read from the card. The offline
        /// path refuses the card in that case, and the online path caps the server balance at this
        /// value for writable cards.
        /// </summary>
        private decimal dAmount = 0;               // 卡内余额
        /// <summary>
        /// Copied as the offline discount balance when the backend cannot be reached. The shown
        /// code assigns it no other value.
        /// </summary>
        private decimal dDisAmount = 0;            // 卡内优惠余额
        /// <summary>
        /// Chip ID from the reader, cleared at each reader pass, so it is empty for keyed or
        /// payment-code input. It is passed to the backend validation and the password dialog, and
        /// each new row stores it in fchrSCID.
        /// </summary>
        private string strSCID = "";               //设备卡ID
        /// <summary>
        /// Re-entry gate for timer1. timer1_Tick clears it before reading. The reader branch sets
        /// it again when it finishes, and StartTime sets it when keyed input restarts the timer.
        /// This keeps a slow read, for example one waiting on a message box, from being overlapped
        /// by the next tick.
        /// </summary>
        private bool TimerTranFlag;  //判断定时器标志
        /// <summary>
        /// Rows behind datavgrid, one per card, with columns built in InitSetData. GetSumValue,
        /// HaveSameCode and btnOK_Click reassign it from datavgrid.DataSource once a source is
        /// bound, so after DataBind the field and the grid refer to the same table.
        /// </summary>
        System.Data.DataTable SavingcardInfo = null;  //绑定财数据
        /// <summary>
        /// Stays true unless InitReadEquipment finds StoredCardMode "1" with no reader open. When
        /// false, timer ticks are treated as the end of keyed input, and ReadCardByEquipment
        /// submits pressTempString instead of reading the reader.
        /// </summary>
        private bool OnlyWriteByInPutRate = true;  //只在输入完成时写卡
        /// <summary>
        /// Fetched lazily in ShowDisplay the first time it is needed. If the device manager returns
        /// null, only the second-screen output runs.
        /// </summary>
        private ILineDisplayControlExt disPlayControl = null;
        /// <summary>
        /// Filled by btnOK_Click from GetSumValue just before the dialog closes, and read back by
        /// the caller through ConsumeSum.
        /// </summary>
        private double consumeSum = 0;

        /// <summary>
        /// Factory used once in InitReadEquipment. Icardcom below is the reader instance it
        /// returns, and it stays null if InitReadEquipment never ran or the factory threw.
        /// </summary>
        UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory cardcom = null;
        UFIDA.Retail.ReadCardEquipment.IReadCardBase Icardcom;
        /// <summary>
        /// Result of OpenEquipment. It is also set false when a reader pass times out, after which
        /// ticks stop reading the card.
        /// </summary>
        private bool isopenReadEquipment = false;
        /// <summary>
        /// In StoredCardMode "1", typed characters collect here instead of appearing in
        /// txt_cardcode. A timer tick submits the buffer when it reaches MaxReadLength and
        /// otherwise discards it.
        /// </summary>
        string pressTempString = "";              //临时按键字符串
        /// <summary>
        /// datavgrid_CellEnter acts only while this is true. It starts true, and the shown code
        /// only ever sets it to true.
        /// </summary>
        private bool isOpenForm = true; //界面时否刚打开
        /// <summary>
        /// The last key seen by ProcessCmdKey. exNumberic_money_TextLeave_1 acts only when this key
        /// was Return.
        /// </summary>
        private System.Windows.Forms.Keys keystype = new Keys();//键类型
        /// <summary>
        /// Set true only at the end of a successful SetValueAndValid. OprateAfterReadCard,
        /// btnOK_Click and exNumberic_money_TextLeave_1 check it before adding a row. RowAddInfo
        /// clears it after adding, so one validation yields at most one row.
        /// </summary>
        private bool isok = false;

        /// <summary>
        /// 队尾应付获取应付赋值
        /// </summary>
        public double TotalOweMoney
        {
            get
            {
                return this._totalOweMoney;
            }
            set
            {
                this._totalOweMoney = value;
            }
        }
        /// <summary>
        /// The amount this dialog has to cover. It is negative for a refund whose balance is owed
        /// back. Its sign decides how typed amounts are flipped, and its absolute value caps the
        /// total in FloatMoneyAuth and btnOK_Click.
        /// </summary>
        private double _totalOweMoney;
        /// <summary>
        /// Selects the refund arithmetic in FloatMoneyAuth and in both grid edit handlers, and is
        /// passed to CardValidateConsume.
        /// </summary>
        private bool refundmentflag = false; //退款标识


        /// <summary>
        /// Supplies TimeInterval for StartTime, MaxReadLength for keyed input, and GetReadConfig
        /// for reader mode "1" without a reader.
        /// </summary>
        UFIDA.Retail.GatheringReceipt.business.BusinesOperate businesOperate = new UFIDA.Retail.GatheringReceipt.business.BusinesOperate();

        private System.Collections.Hashtable objcoardcordinfo;     

        /// <summary>
        /// Counts Return-driven leaves of exNumberic_money. Every second one is ignored and the
        /// counter goes back to 0: leaves 1 and 3 add a row, while leaves 2 and 4 do nothing.
        /// </summary>
        private int eventnumb = 0;
        private int eventnumb1 = 0;
        /// <summary>
        /// Records the card code most recently passed to row adding. The shown code does not read
        /// it back.
        /// </summary>
        private string strOldCardCode = ""; //缓存多张卡输入的时候的旧值
        /// <summary>
        /// Note text from the validation reply or the payment-code lookup. AddNewRow copies it into
        /// the row's fchrMemo.
        /// </summary>
        private string strMemo = "";  //备注（用于查询的储值卡的和有关）
        /// <summary>
        /// Password returned by the password dialog in SetValueAndValid. AddNewRow copies it into
        /// each new row's fchrPassword. Payment-code rows get theirs from CheckGatheringMoney
        /// instead.
        /// </summary>
        private string password = "";
        /// <summary>
        /// Set true in SetValueAndValid when the connection check fails and a chip balance was
        /// read. Nothing in this form sets it back, so every later card in the dialog takes the
        /// offline path and skips the backend.
        /// </summary>
        private bool offLine = false;
        /// <summary>
        /// Reader's CanWrite value for the last card read, set to 0 for keyed input. Offline use
        /// requires it to be non-zero. Online, a value of 1 makes the chip balance the reference
        /// balance.
        /// </summary>
        int iCanWrite = 0;         //储值卡是否可写0是不可读，1是可读
        /// <summary>
        /// Formatted balance strings stored in the row columns fchrBeforeMoney and
        /// fchrBeforeDisMoney. GetSumValue divides by the first and multiplies by the second to
        /// share out the discount.
        /// </summary>
        private string beforeMoney = "";
        private string beforeDisMoney = "";

        /// <summary>
        /// Parent payment form. InitStyle copies its position, size and MainPanel geometry, so it
        /// must be set before the dialog is shown.
        /// </summary>
        private FormPay frmPay;    //父窗体
        /// <summary>
        /// Set by SetValueAndValid when a repeated card's amount cell is already current.
        /// OprateAfterReadCard then opens that cell for editing and clears the flag.
        /// </summary>
        private bool isHaveSameCode = false;//判断是否存在卡号
        /// <summary>
        /// Owed amount as passed to the constructor. SetTexFocus compares it, formatted, with the
        /// running total and moves focus to OK when the two strings match.
        /// </summary>
        private double flotAmount = 0.0;
        /// <summary>
        /// No-password limit for payment-code cards. AddNewRow stores it in flotTopGatheringMoney,
        /// where CheckGatheringMoney compares it with the row amount. OprateAfterGatheringCode
        /// resets it to 0 when it finishes, so keyed cards added later carry a limit of 0.
        /// </summary>
        private double topGatheringMoney = 0.0;  //[20180118优化,付款码]队尾款获取付款码限额之内，再输入储值卡密码
        /// <summary>
        /// When non-empty, GetSumValue takes the discount rate from the earlier consumption
        /// recorded for this voucher. It also appears in SetValueAndValid's password rule for
        /// unbound cards.
        /// </summary>
        private string strColRetailVouchID = "";  //[20180118优化,付款码]当为退时储值卡消费takeOffingVouchId临时变量
        #endregion Fields

        #region Propertys (5)

        public System.Collections.Hashtable CoardCordInfo
        {
            set { objcoardcordinfo = value; }
        }
        public bool Refundmentflag
        {
            get
            {

                return refundmentflag;
            }
            set
            {
                refundmentflag = value;
            }
        }
        /// <summary>
        /// 储值卡消费金额
        /// </summary>
        public double ConsumeSum { set { this.consumeSum = value; } get { return consumeSum; } }

        public string ColRetailVouchID { set { strColRetailVouchID = value; } get { return strColRetailVouchID; } }
        #endregion Propertys

        #region Constructors (4)

        /// <summary>
        /// Builds the grid table and styles the grid only. It sets no owed amount, leaves frmPay
        /// null and opens no reader, so the timer never starts on its own.
        /// </summary>
        public frmConsumeBySavingCard()
        {
            InitializeComponent();
            this.ApplyUIText();
            this.InitSetData();
            InitGridStyle();
        }
        /// <summary>
        /// 储值卡收款
        /// </summary>
        /// <param name="flotAmount">应付金额</param>
        public frmConsumeBySavingCard(double flotAmount)
        {
            InitializeComponent();
            this.ApplyUIText();
            this.InitSetData();
            // Opens the reader before the amounts are set. Timer ticks are delivered on the UI
            // thread, so the first read cannot run until the constructor returns.
            this.InitReadEquipment();
            // Both fields start from the same value. TotalOweMoney can change later through its
            // setter, but flotAmount keeps the constructor value for SetTexFocus.
            this._totalOweMoney = flotAmount;
            this.flotAmount = flotAmount;
            this.lab_sumFloatMoney.Text = flotAmount.ToString(SysPara.FormatMoney());
            // Prefills the hidden amount box with the full amount owed, so the first card defaults
            // to paying everything. FloatMoneyAuth later caps the amount at that card's balance.
            this.exNumberic_money.ControlValue = flotAmount.ToString(SysPara.FormatMoney());
            this.exTex_beforbalance.Format = SysPara.FormatMoney(); // "0.00";

        }
        /// <summary>
        /// 储值卡收款
        /// </summary>
        /// <param name="flotAmount">应付金额</param>
        /// <param name="FormPay">父窗体</param>
        public frmConsumeBySavingCard(double flotAmount, FormPay formPay)
        {
            InitializeComponent();
            this.ApplyUIText();
            this.InitSetData();
            this.InitReadEquipment();
            this._totalOweMoney = flotAmount;
            this.flotAmount = flotAmount;
            this.lab_sumFloatMoney.Text = flotAmount.ToString(SysPara.FormatMoney());
            this.exNumberic_money.ControlValue = flotAmount.ToString(SysPara.FormatMoney());
            this.exTex_beforbalance.Format = SysPara.FormatMoney();
            // Needed by InitStyle, which the Shown handler calls. This is the constructor that
            // supports the normal show path.
            this.frmPay = formPay;
        }
        #endregion Constructors

        #region Methods (61)

        #region Public methods (9)
        /// <summary>
        /// 初始化Grid表格样式
        /// </summary>
        protected void InitGridStyle()
        {
            // Called only from the parameterless constructor. The other constructors keep the
            // designer's grid settings.
            datavgrid.RowTemplate.Height = 39;
            datavgrid.ColumnHeadersHeight = 24;
            datavgrid.RowHeadersWidth = 24;
            datavgrid.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            datavgrid.CellBorderStyle = DataGridViewCellBorderStyle.None;
            datavgrid.GridColor = Color.FromArgb(153, 153, 153);
            datavgrid.ColumnHeadersDefaultCellStyle.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            datavgrid.BorderStyle = BorderStyle.FixedSingle;
            datavgrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            // flotMoney is a designer column that InitializeComponent does not add to datavgrid.
            // The bound amount column is flaotMoney, so this format does not reach the grid.
            flotMoney.DefaultCellStyle.Format = SysPara.FormatMoney();

        }

        /// <summary>
        /// 创建delete按钮列
        /// </summary>
        protected void CreateDeleteColumn()
        {
            //设置列名
            this.colDelete.HeaderText = string.Empty;
            this.colDelete.Name = "colDelete";
            this.colDelete.ReadOnly = true;
            this.colDelete.Resizable = DataGridViewTriState.False;
            this.colDelete.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.colDelete.Width = 76;
            // getImage throws when the file is missing. The image is then painted over: background
            // fill, border, then the header text centred.
            Image curimage = getImage("payButtonbg_03.png");
            using (Graphics g = Graphics.FromImage(curimage))
            {
                Color fcol = Color.FromArgb(157, 162, 162);
                Font curfont = new Font("微软雅黑", 9f, FontStyle.Bold, GraphicsUnit.Point);
                Size strsize = g.MeasureString(UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_btDelete_HeaderText, curfont).ToSize();
                // Integer division before the float assignment. For example, a 77-pixel image with
                // 40-pixel text gives (77 - 40) / 2 = 18.
                float textx = (curimage.Width - strsize.Width) / 2;
                // The extra 2 pixels move the text down from the exact vertical centre.
                float texty = (curimage.Height - strsize.Height) / 2 + 2;
                SolidBrush bgcol = new SolidBrush(Color.FromArgb(232, 248, 249));
                g.FillRectangle(bgcol, 0, 0, curimage.Width, curimage.Height);
                Pen borderpen = new Pen(Color_Button_BorderColor);
                g.DrawRectangle(borderpen, 0, 0, curimage.Width, curimage.Height);
                using (SolidBrush fcube = new SolidBrush(fcol))
                {
                    g.DrawString(UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_btDelete_HeaderText, curfont, fcube, textx, texty);
                }
            }
            this.colDelete.Image = curimage;
            this.colDelete.ImageLayout = DataGridViewImageCellLayout.Normal;
        }
        public Image getImage(string ImageName)
        {
            // Images are loaded from an Images folder next to the startup folder, not inside it. A
            // missing file makes the Bitmap constructor throw. The path is joined for the platform,
            // since GDI+ opens the file itself and takes no backslashes outside Windows.
            DirectoryInfo path = new DirectoryInfo(Application.StartupPath);
            // A startup folder with no parent makes path.Parent null and this line throw.
            string imgdir = Path.Combine(Path.Combine(path.Parent.FullName, "Images"), ImageName);
            Image curimage = new Bitmap(imgdir);
            return curimage;
        }
        /// <summary>
        /// 初始化读卡设备
        /// </summary>
        public void InitReadEquipment()
        {
            // One try covers the whole setup, so if the factory or OpenEquipment throws, the error
            // is only logged. The later steps then do not run, including the read-only rules and
            // the KeyPress registration.
            try
            {
                // 初始化读卡设备
                cardcom = new UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory();
                Icardcom = cardcom.GetInstance();
                // An already open reader is closed first, so OpenEquipment starts from a known
                // state.
                if (Icardcom.IsOpen())
                {
                    Icardcom.CloseAllEuipment();
                    this.isopenReadEquipment = false;
                }
                this.isopenReadEquipment = Icardcom.OpenEquipment();
                if (this.isopenReadEquipment) //开启定时器
                {
                    // The timer keeps the designer interval of 500 ms here. StartTime sets
                    // businesOperate.TimeInterval only when it is the one that enables the timer.
                    timer1.Enabled = true;

                    TimerTranFlag = true;   //设置定时器可用
                }
                // Modes "1" and "3" decide how the card box accepts input. With a reader open, the
                // box is read-only. Mode "3" without a reader is also read-only. Mode "1" without
                // a reader loads the read config, greys the box, and switches to collecting keys
                // through pressTempString.
                if (Tools.GetStringSysPara("StoredCardMode") == "1" || Tools.GetStringSysPara("StoredCardMode") == "3")
                {
                    if (timer1.Enabled)
                    {
                        txt_cardcode.ReadOnly = true;
                    }
                    else
                    {
                        if (Tools.GetStringSysPara("StoredCardMode") == "3")
                        {
                            txt_cardcode.ReadOnly = true;
                        }
                        else
                        {
                            if (Tools.GetStringSysPara("StoredCardMode") != "3")
                            {
                                businesOperate.GetReadConfig();

                            }
                            txt_cardcode.BackColor = SystemColors.Control;
                            // From now on, ReadCardByEquipment treats timer ticks as the end of
                            // keyed input.
                            this.OnlyWriteByInPutRate = false;
                        }
                    }

                }
              

                // An empty ContextMenu replaces the text box's default right-click menu, so no
                // paste entry is offered.
                txt_cardcode.ContextMenu = new ContextMenu();
                // 注册事件
                this.txt_cardcode.TextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(TextBox_KeyPress);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }
        }
        /// <summary>
        /// In mode "1", characters that pass IsNumbOrChart go into pressTempString and are marked
        /// Handled, so they never show in the box. Other characters are swallowed, Backspace passes
        /// through, and each key starts the timer if it is stopped. In other modes, Enter or
        /// Backspace hands the current text to TextBox_Leave, and characters failing IsNumbOrChart
        /// are swallowed.
        /// </summary>
        private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {

            // Keys pass to the box by default. Only the branches below that set Handled keep a key
            // out.
            e.Handled = false;
            if (Tools.GetStringSysPara("StoredCardMode") == "1")
            {
                StartTime();
                if (e.KeyChar.ToString() == "\b")
                {
                    return;

                }
                if (e.KeyChar.ToString() == "\r")
                {
                    // Enter with characters already buffered goes to the box unhandled. With an
                    // empty buffer it falls through to the character test below.
                    if (pressTempString != "")
                    {
                        return;
                    }
                }
                //实现 按键时只能输入阿拉伯数字
                if (BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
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
                    return;
                }
                
            }
            else
            {
                //实现 按键时只能输入回车和数字和退格
                if (e.KeyChar.ToString() == "\r" || e.KeyChar.ToString() == "\b")
                {
                    TextBox_Leave(sender, e);
                    return;
                }
                else
                {
                    //实现 按键时只能输入阿拉伯数字
                    if (!BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                    {
                        e.Handled = true;
                    }
                }
            }
        }

        // 启动计数器
        public void StartTime()
        {
            // Does nothing if the timer is already running, so a burst of keys does not restart
            // the interval on every key.
            if (timer1.Enabled)
                return;

            timer1.Enabled = true;
            TimerTranFlag = true;
            // The interval is set after enabling, and TimerTranFlag is re-armed so the next tick
            // is processed.
            timer1.Interval = businesOperate.TimeInterval;
        }
        private void timer1_Tick(object sender, System.EventArgs e)
        {
            // The flag is cleared before the read, so a tick that arrives while the read shows a
            // dialog finds it false and is skipped.
            if (TimerTranFlag)
            {
                TimerTranFlag = false;       //设置定时器不可用
                ReadCardByEquipment();
            }
        }
        /// <summary>
        /// 读卡
        /// </summary>
        private void ReadCardByEquipment()
        {
            //如果在读后台*储值卡*信息的时候此方法将禁止执行
            if (this.isBackSystemRunning == true)
            {
                return;
            }
            // Per-read state is reset first. A pass that finds no card then leaves iCanWrite 0,
            // dAmount -1 and strSCID empty for SetValueAndValid.
            iCanWrite = 0;
            dAmount = -1;
            strSCID = "";
            if (this.isopenReadEquipment) //读卡是否开启
            {
                // 连接设备成功
                if (Icardcom != null)
                {
                    //检测光标是否停留在文本框
                    if (this.ActiveControl.Name == txt_cardcode.Name)
                    {
                        DateTime starttime = System.DateTime.Now;
                        string strCardCode = "";
                        strSCID = "";
                        Logger.WriteLine("收款开始读卡:");
                        // Fills both refs. An ID with an empty card number means the chip was read
                        // but carries no card code.
                        Icardcom.GetStoredCardNum(ref strSCID, ref strCardCode);   //读取储值卡返回ID与卡号
                        Logger.WriteLine(string.Format("收款结束读卡:SCID={0}, cardcode={1}", strSCID, strCardCode));
                        DateTime endtime = System.DateTime.Now;
                        if (strCardCode != "")
                        {
                            #region 读卡内储值卡编号，如果不为空
                            // 判断是否重复读卡
                            bool ishavecode = false;
                            // A card already in the grid is not added again. Focus moves to its
                            // row by setting column 2 and then column 3 as current, which raises
                            // the grid's cell events for that row. If column 3 is already current,
                            // the grid is only selected.
                            for (int i = 0; i < datavgrid.Rows.Count; i++)
                            {
                                if (datavgrid["cardacode", i].Value != null)
                                {
                                    if (datavgrid["cardacode", i].Value.ToString() == strCardCode)
                                    {

                                        if (datavgrid.CurrentCell != this.datavgrid[3, i])
                                        {
                                            this.datavgrid.CurrentCell = this.datavgrid[2, i];
                                            this.datavgrid.CurrentCell = this.datavgrid[3, i];
                                        }
                                        else
                                        {

                                            this.datavgrid.Select();
                                        }
                                        ishavecode = true;
                                        break;
                                    }
                                }
                            }
                            // The chip balance is read only when a chip ID came back. Otherwise
                            // dAmount stays -1.
                            if (!string.IsNullOrEmpty(strSCID))
                            {
                                dAmount = Icardcom.GetStoredCardMoney();                //判断卡是否可写            
                            }
                            if (ishavecode == false)
                            {
                                iCanWrite = Tools.GetIntColumnValue(Icardcom.CanWrite);
                                Icardcom.Equipmentbeep(10);      //声音提示
                                // Runs only for a card that is new to the grid, after its
                                // writability has been recorded and the reader has beeped.
                                OprateAfterReadCard(strCardCode);
                            }
                            #endregion
                        }
                        else
                        {
                            //避免资源浪费，等待超时 自动关闭计时器
                            int minute = endtime.Minute - starttime.Minute;
                            int second = endtime.Second - starttime.Second;
                            if (second > 2 || minute > 1)
                            {
                                this.isopenReadEquipment = false;//读卡器关闭
                                if (DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047, MessageBoxDefaultButton.Button1))
                                {
                                    // 关闭计时器
                                    timer1.Enabled = false;
                                }
                            }
                            else
                            {
                                if (!string.IsNullOrEmpty(strSCID) && string.IsNullOrEmpty(strCardCode))
                                {
                                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0144);
                                }
                            }
                        }
                    }
                }
                // Re-arms the gate after every reader pass, found or not, so the next tick reads
                // again.
                TimerTranFlag = true;
                return;
            }
            else
            {
                // Keyed mode in StoredCardMode "1". If MaxReadLength were 16, a 10-character
                // buffer at the tick would be discarded and a 16-character one submitted. The
                // buffer is then cleared and the timer stopped until the next key calls StartTime.
                if (!this.OnlyWriteByInPutRate)
                {
                    if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= businesOperate.MaxReadLength)
                    {
                        iCanWrite = 0;
                        OprateAfterReadCard(pressTempString.Trim());
                    }
                    pressTempString = "";
                    this.timer1.Enabled = false;
                }
            }

        }
        /// <summary>
        /// 读卡或键盘录入后添加一行
        /// </summary>
        /// <param name="strCardCode">储值卡号</param>
        public void OprateAfterReadCard(string strCardCode)
        {
            // The code goes into the box before validation because SetValueAndValid clears the box
            // on duplicates, and later steps and ShowDisplay read it.
            this.txt_cardcode.Text = strCardCode;
            this.SetValueAndValid(strCardCode.Trim());
            if (isok)
            {
                // Refreshes the prefilled amount from the current total before RowAddInfo, so
                // FloatMoneyAuth works from the amount still owed.
                this.ResetValue();
                if (this.RowAddInfo(strCardCode.Trim(), false) == true)
                {
                    this.ResetValue();
                }
                else
                {
                    this.txt_cardcode.Focus();
                }
                // Emptying the box also keeps TextBox_Leave from submitting the same card again
                // when focus moves away.
                this.txt_cardcode.Text = "";
                this.strOldCardCode = strCardCode;
            }
            else
            {
                this.txt_cardcode.Text = "";
                // A repeated card whose amount cell is already current gets that cell opened for
                // editing. Any other failure returns focus to the card box.
                if (isHaveSameCode)
                {
                    if (datavgrid.CurrentCell != null)
                    {
                        //进入单元格编辑模式
                        datavgrid.BeginEdit(true);
                    }
                    isHaveSameCode = false;
                }
                else
                {
                    txt_cardcode.Focus();
                }
            }
        }
        /// <summary>
        /// 初始化表格数据
        /// </summary>
        public void InitSetData()
        {
            // Column names must match the grid columns' DataPropertyName values. Columns created
            // without a type, such as balanceValue, flaotMoney and floatDisMoney, are strings, so
            // amounts are stored as formatted text and parsed again by GetSumValue.
            SavingcardInfo = new DataTable();
            DataColumn cardacode = new DataColumn("cardacode");
            DataColumn balanceValue = new DataColumn("balanceValue");
            DataColumn flaotMoney = new DataColumn("flaotMoney");
            DataColumn fchrMemo = new DataColumn("fchrMemo", typeof(System.String));
            DataColumn fchrSCID = new DataColumn("fchrSCID", typeof(System.String));
            DataColumn fintCanWrite = new DataColumn("fintCanWrite", typeof(System.Int32));
            DataColumn fchrPassword = new DataColumn("fchrPassword", typeof(System.String));
            DataColumn fchrBeforeMoney = new DataColumn("fchrBeforeMoney", typeof(System.String));
            DataColumn ftinOffLine = new DataColumn("ftinOffLine", typeof(System.String));
            DataColumn floatDisMoney = new DataColumn("floatDisMoney");
            DataColumn fchrBeforeDisMoney = new DataColumn("fchrBeforeDisMoney", typeof(System.String));
            DataColumn fbitUYLCard = new DataColumn("fbitUYLCard", typeof(System.String));
            DataColumn fbitPasswordDone = new DataColumn("fbitPasswordDone", typeof(System.String));
            DataColumn flotTopGatheringMoney = new DataColumn("flotTopGatheringMoney", typeof(System.String));
            SavingcardInfo.Columns.Add(cardacode);
            SavingcardInfo.Columns.Add(balanceValue);
            SavingcardInfo.Columns.Add(flaotMoney);
            SavingcardInfo.Columns.Add(fchrMemo);
            SavingcardInfo.Columns.Add(fchrSCID);
            SavingcardInfo.Columns.Add(fintCanWrite);
            SavingcardInfo.Columns.Add(fchrPassword);
            SavingcardInfo.Columns.Add(fchrBeforeMoney);
            SavingcardInfo.Columns.Add(ftinOffLine);
            SavingcardInfo.Columns.Add(floatDisMoney);
            SavingcardInfo.Columns.Add(fchrBeforeDisMoney);
            SavingcardInfo.Columns.Add(fbitUYLCard);
            SavingcardInfo.Columns.Add(fbitPasswordDone);
            SavingcardInfo.Columns.Add(flotTopGatheringMoney);
            // Puts the caret in the card box at start.
            txt_cardcode.Select();              //光标定位储值卡文本框
            // InitSetData runs once per constructor, so each grid handler is attached exactly
            // once.
            datavgrid.CellEnter += new DataGridViewCellEventHandler(datavgrid_CellEnter);
            datavgrid.CellEndEdit += new DataGridViewCellEventHandler(datavgrid_CellEndEdit);
            datavgrid.CellValueChanged += new DataGridViewCellEventHandler(datavgrid_CellValueChanged);
            datavgrid.CellValidated += new DataGridViewCellEventHandler(datavgrid_CellValidated);
            // The card box submits its text whenever it loses focus, not only on Enter.
            txt_cardcode.Leave += new EventHandler(this.TextBox_Leave);


        }

        /// <summary>
        /// 校验填入后的值
        /// 查询是否是通过读卡获取
        /// 首先清空文本框
        /// 如果是读卡则判断该数据是否已经存在
        /// 不存在就添加新一行
        /// 存在就进入该行的替换修改状态
        /// </summary>
        /// <param name="strInputCardCode">储值卡编号</param>
        private void SetValueAndValid(string strInputCardCode)
        {
            // On return, isok is true only if every check passed. Each early return leaves it
            // false, so callers do not add a row.
            Logger.WriteLine(string.Format("储值卡校验：{0}", strInputCardCode));
            isok = false;
            // An empty number is refused before any lookup.
            if (string.IsNullOrEmpty(strInputCardCode.Trim()))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0052);
                txt_cardcode.Select();
                txt_cardcode.Focus();
                return;
            }
            // A repeated card is not validated again. The operator is told, the box is cleared,
            // and the existing row's cells are focused instead.
            if (this.HaveSameCode(strInputCardCode.Trim()))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0145);
                this.txt_cardcode.Text = "";
                for (int i = 0; i < datavgrid.Rows.Count; i++)
                {
                    if (datavgrid["cardacode", i].Value != null)
                    {
                        if (datavgrid["cardacode", i].Value.ToString() == strInputCardCode)
                        {
                            if (datavgrid.CurrentCell != this.datavgrid[3, i])
                            {
                                this.datavgrid.CurrentCell = this.datavgrid[2, i];
                                this.datavgrid.CurrentCell = this.datavgrid[3, i];
                            }
                            else
                            {
                                isHaveSameCode = true;
                                this.datavgrid.CurrentCell = this.datavgrid["flaotMoney", i];
                                this.datavgrid.Focus();
                            }
                            break;
                        }
                    }
                }
                return;
            }
            // 断网判断为false时读卡获取余额
            if (this.offLine || !BusinessHelper.IsConnecttion())
            {
                Logger.WriteLine(string.Format("离线校验卡：{0}", strInputCardCode));
                // Offline use must be allowed by the AllowUseStoredCardOffLine setting.
                if (!SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0204);
                    return;
                }
                // A card that cannot be written, including any typed number, cannot be used
                // offline.
                if (this.iCanWrite == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0146);
                    return;
                }
                bool isHaveCode = false;
                string strCardCode1 = "";
                string strSCID1 = "";
                //断网时当前读卡器是否连接
                if (this.isopenReadEquipment && Icardcom != null)
                {
                    this.Icardcom.GetStoredCardNum(ref strSCID1, ref strCardCode1);
                    if (strCardCode1.Length > 0)
                    {
                        isHaveCode = true;
                    }
                }
                if (!isHaveCode)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0147);
                    return;
                }
                // Formatted before the -1 test. That path returns, so a row is never built from
                // the -1 value.
                this.beforeMoney = dAmount.ToString(SysPara.FormatMoney());
                if (dAmount == -1)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0148);
                    this.txt_cardcode.Select();
                    this.txt_cardcode.Focus();
                    return;
                }
                else
                {
                    // From here on, this and later cards skip the backend calls below and take
                    // their balance from the chip.
                    this.offLine = true;
                }
            }
            // 获取储值卡信息 参数FbitIntPwd  获取返回参数是否是积分密码
            Modle.ReturnCardInfo returnInfo = new UFIDA.Retail.GatheringReceipt.Modle.ReturnCardInfo();
            bool FbitIntPwd = false;
            // This first online call only learns whether the card is bound (FbitBandUEL) and what
            // its no-password limit is. The password prompt below depends on both. It asks with no password,
            // so that one wrongly typed before does not refuse the card again.
            if (!this.offLine)
            {
                Logger.WriteLine(string.Format("在线校验卡是否校验密码：{0}", strInputCardCode));
                this.isBackSystemRunning = true;
                string error = "";
                returnInfo = business.InTerfaceCartSavingOperater.CardValidateConsume(strInputCardCode, 0, refundmentflag,
                    "", ref error, this.strSCID);
                this.isBackSystemRunning = false;
                if (error != "")
                {
                    RetailMessageBox.ShowInformation(error);
                    isok = false;
                    return;
                }
                // For a bound card, a password is needed only above its no-password limit. With a
                // limit of 100, an owed amount of 120 sets the flag and 80 does not.
                if (returnInfo.FbitBandUEL && _totalOweMoney > Convert.ToDouble(returnInfo.FNoPasswordLimit))
                {
                    FbitIntPwd = true;
                }
            }
            // A password is asked in two cases. For an unbound card, both password settings must
            // be on and either something is owed or no return voucher is set. For a bound card,
            // the amount owed must be over its limit.
            if ((Tools.GetBoolSysPara("StoredCardConsumeNeedPwd") &&
                Tools.GetBoolSysPara("UsePwdToStoredCard") &&
                ((_totalOweMoney > 0 || string.IsNullOrEmpty(ColRetailVouchID)) && !returnInfo.FbitBandUEL)) ||
                (returnInfo.FbitBandUEL && FbitIntPwd != false))
            {
                // The dialog receives the offline flag, reader and chip ID, so it can check the
                // password against the card. Cancelling returns with isok still false.
                FormPwdInput fm = new FormPwdInput();
                fm.isOffLine = this.offLine;
                fm.Icardcom = this.Icardcom;
                fm.SCID = this.strSCID;//储值卡ID
                fm.CardCode = strInputCardCode;     //储值卡编号
                fm.IsGathering = true;
                fm.card = this;
                if (System.Windows.Forms.DialogResult.OK == fm.ShowDialog())
                {
                    password = fm.Password;                //储值卡密码
                }
                else
                {
                    txt_cardcode.Select();
                    txt_cardcode.Focus();
                    return;
                }
            }

            // 获取储值卡信息操作
            if (offLine)
            {
                // Offline balances come from the chip. Every row already in the table is marked
                // offline too, so the whole payment is settled the same way.
                returnInfo.FloadAmount = dAmount.ToString();  //储值卡金额
                returnInfo.FloatDisAmount = dDisAmount.ToString();
                returnInfo.Memo = "";
                if (SavingcardInfo != null)
                {
                    if (SavingcardInfo.Rows.Count > 0)
                    {
                        foreach (DataRow dr in SavingcardInfo.Rows)
                        {
                            dr["ftinOffLine"] = Tools.GetIntColumnValue(this.offLine);
                        }
                    }
                }
            }
            else
            {
                Logger.WriteLine(string.Format("在线校验卡：{0}", strInputCardCode));
                this.isBackSystemRunning = true;
                string error = "";
                // Second call, now with the password, which the backend checks. Any error text
                // stops validation.
                returnInfo = business.InTerfaceCartSavingOperater.CardValidateConsume(strInputCardCode, 0, refundmentflag,
                    password, ref error, this.strSCID);
                this.isBackSystemRunning = false;
                if (error != "")
                {
                    RetailMessageBox.ShowInformation(error);
                    isok = false;
                    return;
                }
                // A card the backend reports as not sold is refused even when everything else
                // passes.
                if (!returnInfo.FbitSaled)
                {
                    RetailMessageBox.ShowInformation("该储值卡为未销售状态，不允许消费！");
                    isok = false;
                    return;
                }
                // Server balances are the default. For writable cards they may be replaced by the
                // chip balance below.
                this.beforeMoney = Convert.ToDouble(returnInfo.FloadAmount).ToString(SysPara.FormatMoney());
                this.beforeDisMoney = Convert.ToDouble(returnInfo.FloatDisAmount).ToString(SysPara.FormatMoney());
                if (this.iCanWrite == 1)
                {
                    this.beforeMoney = this.dAmount.ToString(SysPara.FormatMoney());
                    if (this.dAmount != -1 && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        // The server balance is lowered to the chip balance when the chip holds
                        // less. With 150 on the server and 120 on the chip, 120 is used.
                        if (Convert.ToDecimal(returnInfo.FloadAmount) > dAmount)
                        {
                            returnInfo.FloadAmount = dAmount.ToString();
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(strSCID))
                        {
                            this.beforeMoney = Convert.ToDouble(returnInfo.FloadAmount).ToString(SysPara.FormatMoney());
                        }
                    }
                }
                else
                {
                    this.beforeMoney = Convert.ToDouble(returnInfo.FloadAmount).ToString(SysPara.FormatMoney());
                    this.beforeDisMoney = Convert.ToDouble(returnInfo.FloatDisAmount).ToString(SysPara.FormatMoney());
                }
            }
            // The hidden balance box carries this card's balance to FloatMoneyAuth and AddNewRow.
            this.exTex_beforbalance.ControlValue = returnInfo.FloadAmount;
            strMemo = returnInfo.Memo;
            isok = true;
        }
        /// <summary>
        /// 将数据添加到行上
        /// </summary>
        /// <param name="cardacode">储值卡编号</param>
        /// <returns>true是成功，false失败</returns>
        private bool RowAddInfo(string cardacode, bool uylCard)
        {
            // Any exception shows its message and is logged, and the method returns false.
            bool isadd = false;
            try
            {
                string errostring = "";
                double aftervalue = 0;
                bool overstepMoney = false;
                if (string.IsNullOrEmpty(cardacode))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0152);
                    isadd = false;
                }
                else
                {
                    // Errors block the row, except the over-balance case. There the message is
                    // shown and the row is added with the amount capped at the balance.
                    double opereatormoney = FloatMoneyAuth(ref errostring, ref aftervalue, ref overstepMoney);
                    if (errostring.Trim() != "" && !overstepMoney)
                    {

                        RetailMessageBox.ShowInformation(errostring);
                    }
                    else
                    {
                        if (overstepMoney) RetailMessageBox.ShowInformation(errostring);
                        
                        // The amount is passed already formatted. AddNewRow may still hold the row
                        // back when CheckGatheringMoney returns false.
                        AddNewRow(cardacode, opereatormoney.ToString(SysPara.FormatMoney()), uylCard);//添加一行 
                        // The customer display shows the balance after, the amount and the balance
                        // before, in that order.
                        ShowDisplay(4, aftervalue.ToString(SysPara.FormatMoney()), opereatormoney.ToString(SysPara.FormatMoney()), Convert.ToDouble(this.exTex_beforbalance.ControlValue).ToString(SysPara.FormatMoney()));
                        DataBind();   //重新绑定datagrid数据
                        isadd = true;
                        // The balance box and isok are cleared so the same validation cannot add a
                        // second row.
                        this.exTex_beforbalance.ControlValue = "";
                        this.isok = false;
                    }
                    
                    // Clearing the box in every outcome stops TextBox_Leave from resubmitting the
                    // number.
                    this.txt_cardcode.Text = "";
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowInformation(ex.Message);
                Logger.WriteLine(ex.ToString());
            }
            return isadd;
        }
        /// <summary>
        /// 将数据添加到行上
        /// </summary>
        /// <param name="errostring">返回信息</param>
        /// <param name="aftervalue">返回的
        ///  输入金额
        ///  </param>
        /// <returns>输入金额</returns>
        private double FloatMoneyAuth(ref string errostring, ref double aftervalue, ref bool overstepMoney)
        {
            // Both values are parsed from the hidden boxes: the card balance set during
            // validation, and the amount prefilled by ResetValue or the constructor.
            double befroban = Convert.ToDouble(this.exTex_beforbalance.ControlValue);
            //应付消费金额
            double inputvalue = Convert.ToDouble(this.exNumberic_money.ControlValue);
            errostring = "";
            overstepMoney = false;
            // A zero amount is refused, and the later checks are skipped.
            if (inputvalue.Equals(0.00))
            {
                
                errostring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0213;
            }
            else
            {
                //当退款的应付为正时收款金额为负数（用于收款结算时处理，退款不允许为负数）
                if (Refundmentflag && _totalOweMoney > 0 && inputvalue < 0)
                {
                    errostring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0214;

                }
                //收款时收款金额为负数时
                if (!Refundmentflag)
                {
                    // Sales cannot take a negative amount or more than the balance. With a balance
                    // of 50 and an input of 80, the input becomes 50, aftervalue becomes 0 and
                    // overstepMoney is set. A zero balance is only an error, with no cap.
                    if (inputvalue < 0)
                    {
                        errostring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0214;
                    }
                    if (befroban < inputvalue)
                    {
                        if (befroban == 0)
                        {
                            errostring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0215;
                        }
                        else
                        {
                            errostring = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0150, befroban.ToString(SysPara.FormatMoney()));
                            inputvalue = befroban;
                            overstepMoney = true;
                        }
                    }
                    aftervalue = befroban - inputvalue; //输入金额后的卡剩余余额
                    
                }
                else
                {
                    // For a refund of a negative amount owed, a positive input is made negative.
                    // aftervalue then adds the signed amount to the balance.
                    if (_totalOweMoney < 0 && inputvalue > 0)
                        inputvalue = -1 * inputvalue;
                    //退款时剩余余额为现有余额加上充值金额
                    aftervalue = befroban + inputvalue; //输入金额后的卡剩余余额
                }
              
                //检查已使用储值卡消费金额是否大于应付
                double moneySum = inputvalue + GetSumValue();//已使用储值卡+当前储值卡消费金额
                decimal beforePay = Convert.ToDecimal(_totalOweMoney);//应付
                decimal lastPay = Convert.ToDecimal(moneySum);//使用消费金额
                //当前消费金额绝对值大于总消费绝对值
                if (Math.Abs(lastPay) > Math.Abs(beforePay))
                {
                    double moneyMax = Math.Abs(_totalOweMoney);
                    errostring = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0151, moneyMax.ToString(SysPara.FormatMoney()));
                }
            }
            // The returned amount may have been capped to the balance or had its sign flipped.
            // Callers add this value, not the text in the box.
            return inputvalue;
        }
        #endregion Public methods

        #region Private methods (52)

        //删除指定行的数据
        private void deleteRow(int index)
        {
            // The index is checked against the grid's row count, so an out-of-range index does
            // nothing.
            if (datavgrid != null && datavgrid.Rows.Count > index)
            {
                datavgrid.Rows.RemoveAt(index);
            }
        }

        /// <summary>
        /// 重置table的数据
        /// </summary>
        public void ResetValue()
        {
            // Prefills the next amount with what is still owed. Owed 100 with rows totalling 70
            // gives 30.00, and 100 or more gives 0.00. A refund owed -50 with -20 already used
            // gives -30.00.
            double sum = GetSumValue();
            this.lab_SumFloatMoneyPay.Text = sum.ToString(SysPara.FormatMoney());
            if (Math.Abs(TotalOweMoney) <= Math.Abs(sum))                  //消费金额大于应付
            {
                this.exNumberic_money.TextBox.Text = "0.00";
            }
            else
            {
                double remain = TotalOweMoney - sum;
                this.exNumberic_money.TextBox.Text = remain.ToString(SysPara.FormatMoney());
            }
        }
        /// <summary>
        /// 计算当前表格的数据
        /// </summary>
        /// <returns></returns>
        public double GetSumValue()
        {
            // Returns the plain sum of the amount column. As a side effect, it rewrites each row's
            // floatDisMoney. Errors, including those rethrown by GetHistoryCardRate, are logged,
            // and the sum reached so far is returned.
            double sum = 0;
            double totalMoney = 0;
            try
            {
                
                // The bound table replaces the field, so rows added through the grid are counted
                // too.
                if (datavgrid.DataSource != null)
                {                   
                    SavingcardInfo = datavgrid.DataSource as DataTable;
                }
                if (SavingcardInfo != null)
                {
                    if (SavingcardInfo.Rows.Count > 0)
                    {
                        foreach (DataRow dr in SavingcardInfo.Rows)
                        {
                            // Rows with an empty amount add nothing and keep their discount value.
                            if ((dr["flaotMoney"] != null) && dr["flaotMoney"].ToString().Trim() != "")
                            {
                                sum = sum + Convert.ToDouble(dr["flaotMoney"]);
                                // Without a return voucher, the discount is shared in proportion
                                // to the balance. Amount 30, balance 100 and discount balance 20
                                // give 30 / 100 * 20 = 6.00. A zero balance gives 0 instead of
                                // dividing.
                                if (string.IsNullOrEmpty(ColRetailVouchID))
                                {
                                    if(Tools.GetDblColumnValue(dr["fchrBeforeMoney"]) == 0.0)
                                    {
                                        totalMoney = 0.0;
                                    }
                                    else
                                    {
                                        totalMoney = Tools.GetDblColumnValue(dr["flaotMoney"]) / Tools.GetDblColumnValue(dr["fchrBeforeMoney"]) * Tools.GetDblColumnValue(dr["fchrBeforeDisMoney"]);
                                    }
                                    
                                }
                                else
                                {
                                    double rate = 0.0;
                                    bool IsExitHistoryRecord = false;
                                    // With a return voucher, the rate of the original consumption
                                    // is used when one is found. A rate of 0.2 on -30 gives -6.00.
                                    // Otherwise the proportional rule above applies.
                                    rate = GetHistoryCardRate(ColRetailVouchID, dr["cardacode"].ToString(), ref IsExitHistoryRecord);
                                    if (IsExitHistoryRecord)
                                    {
                                        totalMoney = rate * Tools.GetDblColumnValue(dr["flaotMoney"]);
                                    }
                                    else
                                    {
                                        if (Tools.GetDblColumnValue(dr["fchrBeforeMoney"]) == 0.0)
                                        {
                                            totalMoney = 0.0;
                                        }
                                        else
                                        {
                                            totalMoney = Tools.GetDblColumnValue(dr["flaotMoney"]) / Tools.GetDblColumnValue(dr["fchrBeforeMoney"]) * Tools.GetDblColumnValue(dr["fchrBeforeDisMoney"]);
                                        }
                                    }
                                }
                                //消费优惠金额
                                dr["floatDisMoney"] = totalMoney.ToString(SysPara.FormatMoney());
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }
            return sum;
        }
        /// <summary>
        /// 获取退货单时储值卡消费的折扣比
        /// </summary>
        /// <param name="strRetailVouchID">退货单的单号</param>
        /// <param name="strCardCode">卡号</param>
        /// <param name="IsExitHistoryRecord">判断收款消费是否存在</param>
        /// <returns></returns>
        private double GetHistoryCardRate(string strRetailVouchID, string strCardCode, ref bool IsExitHistoryRecord)
        {
            // Runs two queries: the first receipt for the retail voucher, then this card's
            // consumption on that receipt. The rate is the discount part divided by the money part
            // of that record.
            string strSql = "";
            string strGatheringVouchId = "";
            DataTable dt = null;
            double disRate = 0.0;
            try
            {
                strSql = "select top 1 fchrGatheringVouchID from GatheringVouch with(nolock) Where fchrRetailVouchID = '{0}'";
                // Quotes are doubled before the value goes into the SQL text.
                strSql = string.Format(strSql, EscapeSqlValue(strRetailVouchID));
                strGatheringVouchId = Tools.GetStringColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, strSql));
                if (!string.IsNullOrEmpty(strGatheringVouchId))
                {
                    strSql = "Select top 1 ConsumeMoney, ConsumeDisMoney from SavingCardConsumeNote with(nolock) Where fchrGatheringVouchID = '{0}' And cardcode = '{1}'";
                    strSql = string.Format(strSql, EscapeSqlValue(strGatheringVouchId), EscapeSqlValue(strCardCode));
                    dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if ((dt != null) && (dt.Rows.Count > 0))
                    {
                        IsExitHistoryRecord = true;
                        disRate = Tools.GetDblColumnValue(dt.Rows[0]["ConsumeDisMoney"]) / Tools.GetDblColumnValue(dt.Rows[0]["ConsumeMoney"]);
                    }
                    else
                    {
                        IsExitHistoryRecord = false;
                    }
                }
                else
                {
                    IsExitHistoryRecord = false;
                }
            }
            catch (Exception ex)
            {
                IsExitHistoryRecord = false;
                // Rethrown with the message only, so the caller sees a plain Exception and not the
                // original type.
                throw new Exception(ex.Message);
            }
            return disRate;
        }
        // 转义SQL字符串常量中的单引号
        private static string EscapeSqlValue(string value)
        {
            // Doubles each single quote, so a'b becomes a''b. Null is returned as null.
            return value == null ? null : value.Replace("'", "''");
        }
        public bool HaveSameCode(string cardcode)
        {
            // Syncs the field from the grid's source first, then checks for the code. An empty or
            // missing table counts as no match.
            bool have = false;
            if (datavgrid.DataSource != null)
            {
                SavingcardInfo = datavgrid.DataSource as DataTable;
            }
            if (SavingcardInfo != null)
            {
                if (SavingcardInfo.Rows.Count > 0)
                {
                    have = HaveItemInDataTable(SavingcardInfo, cardcode);
                }
            }

            return have;
        }
        public bool HaveItemInDataTable(DataTable dt, string itemname)
        {
            // Stops at the first match. The item is trimmed but the stored code is not, so a
            // stored code with spaces will not match.
            bool result = false;
            //检测存储是否有重复值
            try
            {
                if (dt != null)
                {
                    if (dt.Rows.Count > 0)
                    {
                        foreach (DataRow dr in dt.Rows)
                        {
                            if (dr["cardacode"] != null && dr["cardacode"].ToString().Equals(itemname.Trim()))
                            {
                                result = true;
                                return result;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
            return result;
        }
        /// <summary>
        /// 设置文本框焦点
        /// </summary>
        /// <param name="paySum">统计储值卡消费金额</param>
        public void SetTexFocus(string paySum)
        {
            try
            {
                // Focus goes to OK when the total equals the original amount owed as formatted
                // text. With 100 owed, a total of "100.00" moves focus to OK. Any exception is
                // ignored.
                if (flotAmount.ToString(SysPara.FormatMoney()) == paySum)
                {
                    btnOK.Focus();
                }
                else
                {
                    txt_cardcode.Focus();
                }
            }
            catch (Exception ex)
            {

            }
        }
        /// <summary>
        /// exNumberic_money is hidden in the designer, so this handler runs only if the box is
        /// shown or focused from code.
        /// </summary>
        private void exNumberic_money_TextLeave_1(object sender, gerenalEventAgrs e)
        {
            if (keystype == Keys.Return)
            {
                eventnumb = eventnumb + 1;
                if (eventnumb == 2)
                {
                    eventnumb = 0;
                    return;
                }                                     //当第一次离开时添加一行
                // With no card number, focus goes to OK instead of adding a row.
                if (string.IsNullOrEmpty(txt_cardcode.Text.Trim()))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0152);
                    btnOK.Focus();
                    return;
                }
                // A number typed but not validated cannot be added from here.
                if (!isok)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0153);
                    return;
                }
                if (RowAddInfo(txt_cardcode.Text.Trim(), false) == true)
                {
                    this.ResetValue();
                    btnCancel.Focus();
                }
                else
                {
                    this.txt_cardcode.Focus();
                }
            }
        }
        private void frmConsumeBySavingCard_FormClosed(object sender, FormClosedEventArgs e)
        {

        }
        private void frmConsumeBySavingCard_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closes the reader only if this form opened it. Close errors are ignored, and the
            // timer is stopped so no tick runs after closing.
            if (this.Icardcom != null)
            {
                try
                {
                    if (this.isopenReadEquipment)
                    {
                        this.Icardcom.CloseAllEuipment();
                    }
                }
                catch
                {

                }
            }
            this.timer1.Enabled = false;
        }

        private void frmConsumeBySavingCard_Shown(object sender, EventArgs e)
        {
            // If the caller bound a table carrying fbitBeWriten, that column is removed and
            // changes are accepted before the grid is rebound.
            DataTable dt = this.datavgrid.DataSource as System.Data.DataTable;
            if (dt != null && dt.Columns.Contains("fbitBeWriten"))
            {
                dt.Columns.Remove("fbitBeWriten");
                dt.AcceptChanges();
                this.datavgrid.DataSource = dt;
            }
            // Requires frmPay, which only the two-argument constructor sets.
            InitStyle();
            #region 储值卡作为会员卡功能打开时自动读取会员编码
            if (Tools.GetBoolSysPara("StoredCardAsVIPCard") &&
                Tools.GetStringSysPara("StoredCardMode") == "2" &&
                !string.IsNullOrEmpty(VipCardCode) &&
                string.IsNullOrEmpty(ylCashCode.cashCode))
            {
                // Moving focus to btnOK raises txt_cardcode's Leave event, and TextBox_Leave
                // submits the prefilled card. Focus then returns to the box with its text
                // selected.
                txt_cardcode.Text = VipCardCode;
                txt_cardcode.Focus();
                txt_cardcode.Select();
                txt_cardcode.SelectAll();
                btnOK.Focus();
                txt_cardcode.Focus();
                txt_cardcode.Select();
                txt_cardcode.SelectAll();
            }
            #endregion
            // On touch screens a numeric on-screen keyboard opens halfway down the form and is
            // tied to this window's handle.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point pt = this.Location;
                UFIDA.Retail.TouchKeys.KeyboardControl.OpenKeyboard(pt.X, this.Location.Y + this.Height / 2, true, UFIDA.Retail.TouchKeys.InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));//弹出键盘输入
                UFIDA.Retail.TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        protected void InitStyle()
        {
            //获取父窗体的坐标以及大小
            if (this.frmPay.TopLevel)
            {
                this.Location = this.frmPay.Location;
                this.Size = this.frmPay.Size;
            }
            else
            {
                this.Size = new System.Drawing.Size(this.frmPay.Width, Screen.PrimaryScreen.WorkingArea.Height);
                this.Location = this.frmPay.Location;
            }
            mainPanel.Location = this.frmPay.MainPanel.Location;
            mainPanel.Size = new Size(this.frmPay.MainPanel.Width, this.Height);
            // The grid panel starts 54 pixels down, below the card box panel, and fills the height
            // left between the top and bottom panels.
            panel2.Location = new Point(0, 54);
            panel2.Size = new Size(this.frmPay.MainPanel.Width, this.Height - BottomPanel.Height - panel1.Height);
            btnClose.Location = new Point(this.Width - btnClose.Width - 2, 2);
            datavgrid.Size = new Size(panel2.Width - 20, panel2.Height - 30);
            this.txt_cardcode.Width = this.panel1.Width - this.txt_cardcode.Location.X - 10;
            this.txtGatheringCode.Width = this.panel1.Width - this.txtGatheringCode.Location.X - 10;
            this.btnOK.Visible = true;
            this.btnOK.BringToFront();
            // Cancel is right-aligned in the bottom panel, and OK sits 33 pixels to its left.
            this.btnCancel.Location = new Point(BottomPanel.Width - 10 - mainPanel.Margin.Right - btnCancel.Width, this.btnCancel.Location.Y);
            this.btnOK.Location = new Point(BottomPanel.Width - 10 - mainPanel.Margin.Right - btnCancel.Width - btnOK.Width - 33, this.btnCancel.Location.Y);
        }
        //确定按键处理事件
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Text still in the card box must be validated and added before closing. Otherwise OK
            // does nothing.
            if (!string.IsNullOrEmpty(this.txt_cardcode.Text.Trim()))
            {
                if (!isok)
                {
                    return;
                }
                if (RowAddInfo(this.txt_cardcode.Text.Trim(), false) == false)
                {
                    return;
                }
            }
            SavingcardInfo = datavgrid.DataSource as DataTable;

            if (SavingcardInfo != null)
            {
                if (SavingcardInfo.Rows.Count > 0)
                {
                    // Each payment-code row over its limit needs a password now. Cancelling any
                    // prompt aborts OK. Rows that pass are marked done so they are not asked
                    // again.
                    foreach (DataRow CheckDR in SavingcardInfo.Rows)
                    {
                        if (!CheckGatheringMoney(CheckDR))
                        {
                            return;
                        }
                        CheckDR["fbitPasswordDone"] = true;
                    }
                }
                else
                {
                    // With no rows, OK closes with a total of 0.
                    consumeSum = GetSumValue();
                    this.DialogResult = DialogResult.OK;
                    this.Close();
                    return;
                }
            }
            else
            {
                consumeSum = GetSumValue();
                this.DialogResult = DialogResult.OK;
                this.Close();
                return;
            }
            //校验输入金额是否大于应付金额remain
            double sum = this.GetSumValue();//使用储值卡总额aa
            // The total is rounded through the money format before the comparison. With a
            // two-decimal format, 100.004 becomes 100.00 and passes against 100 owed.
            sum = Tools.GetDblColumnValue(sum.ToString(SysPara.FormatMoney()));
            if (Math.Abs(sum) > Math.Abs(_totalOweMoney))
            {
                //当前最大消费金额等于该次应付金额(带消费金额的正负属性)
                double moneyMax = Math.Abs(_totalOweMoney);
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0149 + moneyMax.ToString(SysPara.FormatMoney()));
                return;
            }
            Logger.WriteLine("1");
            Logger.WriteLine(offLine.ToString());
            consumeSum = GetSumValue();
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Only Cancel returns DialogResult.Cancel explicitly. Escape and btnClose call Close,
            // which a modal dialog reports as Cancel.
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Close();
        }
        /// <summary>
        /// 卡号文本框失去焦点
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void TextBox_Leave(object sender, EventArgs e)
        {
            // Nothing is submitted while Cancel holds focus or a backend call is running, so
            // clicking Cancel does not validate a half-typed number.
            string strCardCode = txt_cardcode.Text.Trim();
            if ((!string.IsNullOrEmpty(strCardCode)) && (!btnCancel.Focused) && (isBackSystemRunning != true))
            {
                this.OprateAfterReadCard(strCardCode);
            }
        }
        #endregion Private methods

        #region new YH

        string isExistShow = "";

        private void ShowDisplay(int state, string ConsumeAfterBalance, string ConsumeMoney, string ConsumeBeforBalance)
        {
            // The line display is fetched once and reused. State 2 clears both the line display
            // and the second screen.
            if (disPlayControl == null)
                disPlayControl = UFIDA.Retail.NPos.DeviceManager.getLineDisplayExt();

            if (state == 2)
            {
                //界面关闭时的显示
                if (disPlayControl != null)
                    disPlayControl.DisplayFormatedText(null, 2);
                Tools.DisplayDoubleScreen(null);
                return;
            }

            System.Collections.Hashtable hash = new System.Collections.Hashtable();

            // Output that repeats the previous three strings is skipped, so re-entering the same
            // cell does not redraw the display.
            string showStr = ConsumeAfterBalance + ConsumeMoney + ConsumeBeforBalance;

            if (showStr.Equals(isExistShow))
            {
                return;
            }
            else
            {
                isExistShow = showStr;
            }

            // The card code is taken from txt_cardcode as it stands when this is called.
            hash.Add("Cardcode", this.txt_cardcode.Text);
            hash.Add("ConsumeAfterBalance", ConsumeAfterBalance);
            hash.Add("ConsumeMoney", ConsumeMoney);
            hash.Add("ConsumeBeforBalance", ConsumeBeforBalance);

            if (disPlayControl != null)
                disPlayControl.DisplayFormatedText(hash, state);

            Tools.DisplayDoubleScreen(hash);
        }
        #endregion

        /// <summary>
        /// 国际化资源文件
        /// </summary>
        private void ApplyUIText()
        {
            // datagrid
            this.cardcode.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_cardcode_HeaderText;
            // Resource strings replace the designer's header texts for all grid columns and
            // captions.
            this.flotMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_flotMoney_HeaderText;
            // 结算金额输入框
            this.exNumberic_money.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_exNumberic_money_Caption;
            this.exNumberic_money.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_exNumberic_money_ToolTips;
            // 余额显示框
            this.exTex_beforbalance.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_exTex_beforbalance_Caption;
            this.exTex_beforbalance.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_exTex_beforbalance_ToolTips;
            // 结算金额显示label
            this.label1.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_label1_Text;
            // DataGridView
            cardacode.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_cardacode_HeaderText;
            balanceValue.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_balanceValue_HeaderText;
            flaotMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_flaotMoney_HeaderText;
            fchrMemo.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_fchrMemo_HeaderText;
            fchrSCID.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_fchrSCID_HeaderText;
            fintCanWrite.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_fintCanWrite_HeaderText;
            fchrPassword.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_fchrPassword_HeaderText;
            fchrBeforeMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_fchrBeforeMoney_HeaderText;
            ftinOffLine.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_ftinOffLine_HeaderText;
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_Text;
        }

        // 恢复到窗体原样
        private void BackToOriginalForm()
        {
            // Shrinks the form by 50 pixels and moves the total label and buttons to fixed
            // positions.
            this.Size = new System.Drawing.Size(this.Width, this.Height - 50);
            this.label1.Location = new Point(281, 438);
            this.lab_SumFloatMoneyPay.Location = new Point(376, 438);
            this.btnOK.Location = new Point(616, 440);
            this.btnCancel.Location = new Point(702, 440);
        }

        private void frmConsumeBySavingCard_Load(object sender, EventArgs e)
        {
            //搜银相关，用以确定付款码输入框的大小。
            this.txtGatheringCode.Location = this.txt_cardcode.Location;
            this.txtGatheringCode.Width = this.txt_cardcode.Width;
            // The payment-code box is shown only with UEServer on and offline use off, and only
            // then does it get a Leave handler.
            if (!Tools.GetBoolSysPara("UEServer") || Tools.GetBoolSysPara("AllowUseStoredCardOffLine"))
            {
                this.txtGatheringCode.Visible = false;
            }
            else
            {
                this.txtGatheringCode.Leave += new EventHandler(txtGatheringCode_Leave);
            }

            if (Tools.GetBoolSysPara("UEServer") && ylCashCode.cashCode != null && ylCashCode.cashCode.Length == 18)
            {
                this.txtGatheringCode.BringToFront();
            }
            else
            {
                this.txt_cardcode.BringToFront();
            }

            // A payment code passed in by the caller becomes a row at once. Its mobilePhone serves
            // as the card code, its balances and limit come from ylCashCode, and SetValueAndValid
            // is not called.
            if (!string.IsNullOrEmpty(ylCashCode.cashCode))
            {
                // The limit is rounded through the money format before it is stored.
                topGatheringMoney = Tools.GetDblColumnValue(ylCashCode.topGatheringMoney.ToString(SysPara.FormatMoney()));//储值卡账户累积付款码消费限额
                this.beforeMoney = ylCashCode.beforeMoney.ToString(SysPara.FormatMoney());    //储值卡剩余金额
                this.beforeDisMoney = ylCashCode.beforeDisMoney.ToString(SysPara.FormatMoney()); //剩余数量
                this.exTex_beforbalance.ControlValue = this.beforeMoney;
                strMemo = ylCashCode.memo;
                this.ResetValue();
                if (this.RowAddInfo(ylCashCode.mobilePhone, true) == true)
                {
                    this.ResetValue();
                }
                else
                {
                    this.txt_cardcode.Focus();
                }
                this.txtGatheringCode.Text = "";
                this.strOldCardCode = ylCashCode.mobilePhone;
            }

        }

        private void txtGatheringCode_Leave(object sender, EventArgs e)
        {
            // Same guards as TextBox_Leave, applied to payment codes.
            string strGatheringCode = txtGatheringCode.Text.Trim();
            if ((!string.IsNullOrEmpty(strGatheringCode)) && (!btnCancel.Focused) && (isBackSystemRunning != true))
            {
                this.OprateAfterGatheringCode(strGatheringCode);
            }
        }

        private void OprateAfterGatheringCode(string gatheringCode)
        {
            string strInfo = string.Empty;
            string strCardCode = string.Empty;
            System.Data.DataTable dt = null;
            System.Data.DataRow dr = null;
            // The flag pauses reader ticks and Leave submissions while the query runs.
            this.isBackSystemRunning = true;
            DataSet dsConsume = business.InTerfaceCartSavingOperater.QueryGatheringCode(gatheringCode, ref strInfo);
            this.isBackSystemRunning = false;
            if (!string.IsNullOrEmpty(strInfo))
            {
                // On an error, the card box comes to the front holding the code, so it can be
                // tried as a card number.
                RetailMessageBox.ShowExclamation(strInfo);
                this.txt_cardcode.BringToFront();
                this.txt_cardcode.Text = gatheringCode;
            }
            else if (dsConsume != null && dsConsume.Tables.Count > 0)
            {
                try
                {
                    dt = dsConsume.Tables[0];
                    // An empty first table throws here. The catch shows the error and moves the
                    // code to the card box.
                    dr = dt.Rows[0];
                    strCardCode = Tools.GetStringColumnValue(dr["fchrStoredCardCode"]);
                    // A repeated card returns early, so the limit reset and refocus at the end of
                    // the method are skipped.
                    if (this.HaveSameCode(strCardCode))
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0145);
                        this.txtGatheringCode.Text = "";
                        for (int i = 0; i < datavgrid.Rows.Count; i++)
                        {
                            if (datavgrid["cardacode", i].Value != null)
                            {
                                if (datavgrid["cardacode", i].Value.ToString() == strCardCode)
                                {
                                    if (datavgrid.CurrentCell != this.datavgrid[3, i])
                                    {
                                        this.datavgrid.CurrentCell = this.datavgrid[2, i];
                                        this.datavgrid.CurrentCell = this.datavgrid[3, i];
                                    }
                                    else
                                    {
                                        this.datavgrid.Select();
                                    }
                                    break;
                                }
                            }
                        }
                        return;
                    }
                    // The row's no-password limit, later compared with its amount by
                    // CheckGatheringMoney.
                    this.topGatheringMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(dr["flotNoPasswordLimit"]).ToString(SysPara.FormatMoney()));
                    this.beforeMoney = Tools.GetDblColumnValue(dr["flotAmount"]).ToString(SysPara.FormatMoney());
                    this.beforeDisMoney = Tools.GetDblColumnValue(dr["flotDisAmount"]).ToString(SysPara.FormatMoney());
                    this.exTex_beforbalance.ControlValue = this.beforeMoney;
                    strMemo = Tools.GetStringColumnValue(dr["fchrMemo"]);
                    this.ResetValue();
                    // Added as a payment-code row. AddNewRow asks for the password when the amount
                    // exceeds the limit.
                    if (this.RowAddInfo(strCardCode.Trim(), true) == true)
                    {
                        this.ResetValue();
                    }
                    else
                    {
                        this.txt_cardcode.Focus();
                    }
                    this.txtGatheringCode.Text = "";
                    this.strOldCardCode = strCardCode;
                }
                catch (Exception ex)
                {
                    RetailMessageBox.ShowExclamation("付款码解析返回值出错：" + ex.Message);
                    Logger.WriteLine("OprateAfterGatheringCode error:" + ex.ToString());
                    this.txt_cardcode.BringToFront();
                    this.txt_cardcode.Text = gatheringCode;
                }
            }
            else
            {
                RetailMessageBox.ShowExclamation("付款码查询不到记录，请检查录入的付款码是否正确！");
                this.txt_cardcode.BringToFront();
                this.txt_cardcode.Text = gatheringCode;
            }
            this.txtGatheringCode.Text = "";
            this.txtGatheringCode.Focus();
            // The limit is cleared so cards added later do not inherit it.
            topGatheringMoney = 0.0;
        }

        /// <summary>
        /// 用于检验云联输入储值卡密码
        /// </summary>
        /// <param name="checkingRow"></param>
        private bool CheckGatheringMoney(DataRow checkingRow)
        {
            // Asks only for payment-code rows that have not passed a password yet and whose amount
            // is over their limit. With a limit of 200, an amount of 250 asks and 150 does not.
            // Cancelling returns false.
            if (Tools.GetBoolColumnValue(checkingRow["fbitUYLCard"])
                && !Tools.GetBoolColumnValue(checkingRow["fbitPasswordDone"])
                && Tools.GetDblColumnValue(checkingRow["flaotMoney"]) > Tools.GetDblColumnValue(checkingRow["flotTopGatheringMoney"]))
            {
                FormPwdInput fm = new FormPwdInput();
                fm.isOffLine = this.offLine;
                fm.Icardcom = this.Icardcom;
                // Payment-code rows carry no chip, so no chip ID is passed.
                fm.SCID = "";//储值卡ID
                fm.CardCode = Tools.GetStringColumnValue(checkingRow["cardacode"]);     //储值卡编号
                fm.IsGathering = true;
                fm.card = this;
                if (DialogResult.OK == fm.ShowDialog())
                {
                    checkingRow["fchrPassword"] = fm.Password;                //储值卡密码
                    return true;
                }
                else
                {
                    return false;
                }
            }
            return true;
        }


        #endregion Methods
        #region
        //自定义datagrid表格边框事件
        private void datavgrid_Paint(object sender, PaintEventArgs e)
        {
            // Draws a 1-pixel border just inside the grid's edges.
            Pen GridBorderPen = new Pen(new SolidBrush(Color_Grid_BorderColor), 1);
            e.Graphics.DrawRectangle(GridBorderPen, new Rectangle(0, 0, datavgrid.Width - 1, datavgrid.Height - 1));
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }
        #endregion
        private void frmConsumeBySavingCard_Paint(object sender, PaintEventArgs e)
        {
            // Silver 1-pixel border on the left, top and right edges. The bottom edge is left
            // open.
            ControlPaint.DrawBorder(e.Graphics,
                this.ClientRectangle,
                Color.Silver,
                1, ButtonBorderStyle.Solid, // left   
                Color.Silver,
                1, ButtonBorderStyle.Solid, // top  
                Color.Silver,
                1, ButtonBorderStyle.Solid, // right  
                Color.Silver,
                0, ButtonBorderStyle.None); // bottom
        }

        private void panel3_Paint(object sender, PaintEventArgs e)
        {
            Pen GridBorderPen = new Pen(new SolidBrush(Color_Grid_BorderColor), 1);
            Point startpoint = new Point(10, 95);
            Point endpoint = new Point(BottomPanel.Width - 10, 95);
            e.Graphics.DrawLine(GridBorderPen, startpoint, endpoint);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Standard disposal of designer components.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle9 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle10 = new System.Windows.Forms.DataGridViewCellStyle();
            this.cardcode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.label1 = new System.Windows.Forms.Label();
            this.lab_SumFloatMoneyPay = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.txt_cardcode = new UFIDA.Retail.GatheringReceipt.UserControls.UTextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.txtGatheringCode = new UFIDA.Retail.GatheringReceipt.UserControls.UTextBox();
            this.exTex_beforbalance = new UFIDA.Retail.Components.ExNumbericText();
            this.exNumberic_money = new UFIDA.Retail.Components.ExNumbericText();
            this.panel2 = new System.Windows.Forms.Panel();
            this.datavgrid = new UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview();
            this.cardacode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.balanceValue = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flaotMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrMemo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDelete = new System.Windows.Forms.DataGridViewImageColumn();
            this.fchrSCID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fintCanWrite = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrPassword = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrBeforeMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ftinOffLine = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.floatDisMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrBeforeDisMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitUYLCard = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitPasswordDone = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotTopGatheringMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.BottomPanel = new System.Windows.Forms.Panel();
            this.btnCancel = new UFIDA.Retail.Components.UButton();
            this.btnOK = new UFIDA.Retail.Components.UButton();
            this.lab_sumFloatMoney = new System.Windows.Forms.Label();
            this.lab_summoney = new System.Windows.Forms.Label();
            this.mainPanel = new System.Windows.Forms.Panel();
            this.btnClose = new UFIDA.Retail.Components.UButton();
            this.dataGridViewImageColumn1 = new System.Windows.Forms.DataGridViewImageColumn();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.datavgrid)).BeginInit();
            this.BottomPanel.SuspendLayout();
            this.mainPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // cardcode
            // 
            this.cardcode.HeaderText = "卡号";
            this.cardcode.Name = "cardcode";
            this.cardcode.Width = 150;
            // 
            // flotMoney
            // 
            this.flotMoney.HeaderText = "金额";
            this.flotMoney.Name = "flotMoney";
            // 
            // timer1
            // 
            this.timer1.Interval = 500;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.label1.Location = new System.Drawing.Point(10, 30);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(107, 25);
            this.label1.TabIndex = 52;
            this.label1.Text = "结算金额：";
            // 
            // lab_SumFloatMoneyPay
            // 
            this.lab_SumFloatMoneyPay.Font = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lab_SumFloatMoneyPay.Location = new System.Drawing.Point(140, 30);
            this.lab_SumFloatMoneyPay.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lab_SumFloatMoneyPay.Name = "lab_SumFloatMoneyPay";
            this.lab_SumFloatMoneyPay.Size = new System.Drawing.Size(80, 21);
            this.lab_SumFloatMoneyPay.TabIndex = 54;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.txt_cardcode);
            this.panel1.Controls.Add(this.label2);
            this.panel1.Controls.Add(this.txtGatheringCode);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Margin = new System.Windows.Forms.Padding(2);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(548, 50);
            this.panel1.TabIndex = 55;
            // 
            // txt_cardcode
            // 
            this.txt_cardcode.BackColor = System.Drawing.SystemColors.Window;
            this.txt_cardcode.BorderColor = System.Drawing.Color.Silver;
            this.txt_cardcode.BorderSize = 1;
            this.txt_cardcode.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txt_cardcode.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txt_cardcode.Location = new System.Drawing.Point(80, 20);
            this.txt_cardcode.Name = "txt_cardcode";
            this.txt_cardcode.ReadOnly = false;
            this.txt_cardcode.Size = new System.Drawing.Size(457, 29);
            this.txt_cardcode.TabIndex = 2;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label2.Location = new System.Drawing.Point(10, 22);
            this.label2.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(74, 21);
            this.label2.TabIndex = 1;
            this.label2.Text = "卡号(&F4):";
            // 
            // txtGatheringCode
            // 
            this.txtGatheringCode.BackColor = System.Drawing.SystemColors.Window;
            this.txtGatheringCode.BorderColor = System.Drawing.Color.Silver;
            this.txtGatheringCode.BorderSize = 1;
            this.txtGatheringCode.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txtGatheringCode.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txtGatheringCode.Location = new System.Drawing.Point(80, 20);
            this.txtGatheringCode.Name = "txtGatheringCode";
            this.txtGatheringCode.ReadOnly = false;
            this.txtGatheringCode.Size = new System.Drawing.Size(457, 29);
            this.txtGatheringCode.TabIndex = 3;
            // 
            // exTex_beforbalance
            // 
            this.exTex_beforbalance.AllowNull = false;
            this.exTex_beforbalance.AutoCaptionWidth = true;
            this.exTex_beforbalance.Caption = "余    额:";
            this.exTex_beforbalance.ColSpan = 1;
            this.exTex_beforbalance.ControlValue = "0.00";
            this.exTex_beforbalance.EnableControl = "True";
            this.exTex_beforbalance.Enabled = false;
            this.exTex_beforbalance.Format = "0.00";
            this.exTex_beforbalance.Location = new System.Drawing.Point(410, 71);
            this.exTex_beforbalance.Margin = new System.Windows.Forms.Padding(2);
            this.exTex_beforbalance.MaxValue = 999999999999999D;
            this.exTex_beforbalance.MinValue = -999999999999999D;
            this.exTex_beforbalance.Name = "exTex_beforbalance";
            this.exTex_beforbalance.QueryValue = "0.00";
            this.exTex_beforbalance.Size = new System.Drawing.Size(75, 21);
            this.exTex_beforbalance.TabIndex = 35;
            this.exTex_beforbalance.TabStop = false;
            this.exTex_beforbalance.TextBackColor = System.Drawing.Color.White;
            this.exTex_beforbalance.TextColor = System.Drawing.SystemColors.WindowText;
            this.exTex_beforbalance.TextMaxLen = "15";
            this.exTex_beforbalance.ToolTips = "余   额:";
            this.exTex_beforbalance.Visible = false;
            // 
            // exNumberic_money
            // 
            this.exNumberic_money.AllowNull = false;
            this.exNumberic_money.AutoCaptionWidth = true;
            this.exNumberic_money.Caption = "金    额:";
            this.exNumberic_money.ColSpan = 1;
            this.exNumberic_money.ControlValue = "0.00";
            this.exNumberic_money.EnableControl = "True";
            this.exNumberic_money.Format = "0.00";
            this.exNumberic_money.Location = new System.Drawing.Point(410, 5);
            this.exNumberic_money.Margin = new System.Windows.Forms.Padding(2);
            this.exNumberic_money.MaxValue = 9999999999D;
            this.exNumberic_money.MinValue = -9999999999D;
            this.exNumberic_money.Name = "exNumberic_money";
            this.exNumberic_money.QueryValue = "0.00";
            this.exNumberic_money.Size = new System.Drawing.Size(75, 21);
            this.exNumberic_money.TabIndex = 1;
            this.exNumberic_money.TextBackColor = System.Drawing.Color.White;
            this.exNumberic_money.TextColor = System.Drawing.SystemColors.WindowText;
            this.exNumberic_money.TextMaxLen = "15";
            this.exNumberic_money.ToolTips = "金    额";
            this.exNumberic_money.Visible = false;
            this.exNumberic_money.TextLeave += new UFIDA.Retail.Components.CustomEventHandler(this.exNumberic_money_TextLeave_1);
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.datavgrid);
            this.panel2.Location = new System.Drawing.Point(0, 54);
            this.panel2.Margin = new System.Windows.Forms.Padding(2);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(548, 212);
            this.panel2.TabIndex = 56;
            // 
            // datavgrid
            // 
            this.datavgrid.AllowPlus = true;
            this.datavgrid.AllowTab = false;
            this.datavgrid.AllowUserToAddRows = false;
            this.datavgrid.AllowUserToDeleteRows = false;
            this.datavgrid.AllowUserToResizeRows = false;
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(249)))), ((int)(((byte)(251)))), ((int)(((byte)(253)))));
            dataGridViewCellStyle4.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(251)))), ((int)(((byte)(246)))), ((int)(((byte)(216)))));
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            this.datavgrid.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle4;
            this.datavgrid.BackgroundColor = System.Drawing.Color.White;
            this.datavgrid.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.datavgrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.datavgrid.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable;
            this.datavgrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle5.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            dataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.datavgrid.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle5;
            this.datavgrid.ColumnHeadersHeight = 39;
            this.datavgrid.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.cardacode,
            this.balanceValue,
            this.flaotMoney,
            this.fchrMemo,
            this.colDelete,
            this.fchrSCID,
            this.fintCanWrite,
            this.fchrPassword,
            this.fchrBeforeMoney,
            this.ftinOffLine,
            this.floatDisMoney,
            this.fchrBeforeDisMoney,
            this.fbitUYLCard,
            this.fbitPasswordDone,
            this.flotTopGatheringMoney});
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle6.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle6.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.datavgrid.DefaultCellStyle = dataGridViewCellStyle6;
            this.datavgrid.EnableHeadersVisualStyles = false;
            this.datavgrid.GridColor = System.Drawing.Color.Gainsboro;
            this.datavgrid.Location = new System.Drawing.Point(10, 0);
            this.datavgrid.Margin = new System.Windows.Forms.Padding(0);
            this.datavgrid.MultiSelect = false;
            this.datavgrid.Name = "datavgrid";
            this.datavgrid.OweMoney = 0;
            this.datavgrid.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle7.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle7.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle7.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(153)))), ((int)(((byte)(153)))), ((int)(((byte)(153)))));
            dataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.White;
            dataGridViewCellStyle7.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.datavgrid.RowHeadersDefaultCellStyle = dataGridViewCellStyle7;
            this.datavgrid.RowHeadersVisible = false;
            dataGridViewCellStyle8.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle8.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            this.datavgrid.RowsDefaultCellStyle = dataGridViewCellStyle8;
            this.datavgrid.RowTemplate.Height = 39;
            this.datavgrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.datavgrid.ShowEditingIcon = false;
            this.datavgrid.Size = new System.Drawing.Size(520, 212);
            this.datavgrid.StandardTab = true;
            this.datavgrid.TabIndex = 3;
            this.datavgrid.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.datavgrid_CellClick);
            this.datavgrid.Paint += new System.Windows.Forms.PaintEventHandler(this.datavgrid_Paint);
            // 
            // cardacode
            // 
            this.cardacode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.cardacode.DataPropertyName = "cardacode";
            this.cardacode.HeaderText = "卡号";
            this.cardacode.Name = "cardacode";
            this.cardacode.ReadOnly = true;
            // 
            // balanceValue
            // 
            this.balanceValue.DataPropertyName = "balanceValue";
            dataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            dataGridViewCellStyle9.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle9.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            dataGridViewCellStyle9.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(153)))), ((int)(((byte)(153)))), ((int)(((byte)(153)))));
            dataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle9.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.balanceValue.DefaultCellStyle = dataGridViewCellStyle9;
            this.balanceValue.HeaderText = "余额";
            this.balanceValue.Name = "balanceValue";
            this.balanceValue.ReadOnly = true;
            // 
            // flaotMoney
            // 
            this.flaotMoney.DataPropertyName = "flaotMoney";
            dataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.flaotMoney.DefaultCellStyle = dataGridViewCellStyle10;
            this.flaotMoney.HeaderText = "结算金额";
            this.flaotMoney.Name = "flaotMoney";
            this.flaotMoney.Width = 150;
            // 
            // fchrMemo
            // 
            this.fchrMemo.DataPropertyName = "fchrMemo";
            this.fchrMemo.HeaderText = "备注";
            this.fchrMemo.Name = "fchrMemo";
            this.fchrMemo.ReadOnly = true;
            // 
            // colDelete
            // 
            this.colDelete.HeaderText = "";
            this.colDelete.Image = global::UFIDA.Retail.GatheringReceipt.Properties.Resources.btnDel;
            this.colDelete.Name = "colDelete";
            this.colDelete.Width = 80;
            // 
            // fchrSCID
            // 
            this.fchrSCID.DataPropertyName = "fchrSCID";
            this.fchrSCID.HeaderText = "fchrSCID";
            this.fchrSCID.Name = "fchrSCID";
            this.fchrSCID.Visible = false;
            // 
            // fintCanWrite
            // 
            this.fintCanWrite.DataPropertyName = "fintCanWrite";
            this.fintCanWrite.HeaderText = "fbitCanWrite";
            this.fintCanWrite.Name = "fintCanWrite";
            this.fintCanWrite.Visible = false;
            // 
            // fchrPassword
            // 
            this.fchrPassword.DataPropertyName = "fchrPassword";
            this.fchrPassword.HeaderText = "fchrPassword";
            this.fchrPassword.Name = "fchrPassword";
            this.fchrPassword.Visible = false;
            // 
            // fchrBeforeMoney
            // 
            this.fchrBeforeMoney.DataPropertyName = "fchrBeforeMoney";
            this.fchrBeforeMoney.HeaderText = "fchrBeforeMoney";
            this.fchrBeforeMoney.Name = "fchrBeforeMoney";
            this.fchrBeforeMoney.Visible = false;
            // 
            // ftinOffLine
            // 
            this.ftinOffLine.DataPropertyName = "ftinOffLine";
            this.ftinOffLine.HeaderText = "ftinOffLine";
            this.ftinOffLine.Name = "ftinOffLine";
            this.ftinOffLine.Visible = false;
            // 
            // floatDisMoney
            // 
            this.floatDisMoney.DataPropertyName = "floatDisMoney";
            this.floatDisMoney.HeaderText = "floatDisMoney";
            this.floatDisMoney.Name = "floatDisMoney";
            this.floatDisMoney.Visible = false;
            // 
            // fchrBeforeDisMoney
            // 
            this.fchrBeforeDisMoney.DataPropertyName = "fchrBeforeDisMoney";
            this.fchrBeforeDisMoney.HeaderText = "fchrBeforeDisMoney";
            this.fchrBeforeDisMoney.Name = "fchrBeforeDisMoney";
            this.fchrBeforeDisMoney.Visible = false;
            // 
            // fbitUYLCard
            // 
            this.fbitUYLCard.DataPropertyName = "fbitUYLCard";
            this.fbitUYLCard.HeaderText = "fbitUYLCard";
            this.fbitUYLCard.Name = "fbitUYLCard";
            this.fbitUYLCard.ReadOnly = true;
            this.fbitUYLCard.Visible = false;
            // 
            // fbitPasswordDone
            // 
            this.fbitPasswordDone.DataPropertyName = "fbitPasswordDone";
            this.fbitPasswordDone.HeaderText = "fbitPasswordDone";
            this.fbitPasswordDone.Name = "fbitPasswordDone";
            this.fbitPasswordDone.ReadOnly = true;
            this.fbitPasswordDone.Visible = false;
            // 
            // flotTopGatheringMoney
            // 
            this.flotTopGatheringMoney.DataPropertyName = "flotTopGatheringMoney";
            this.flotTopGatheringMoney.HeaderText = "flotTopGatheringMoney";
            this.flotTopGatheringMoney.Name = "flotTopGatheringMoney";
            this.flotTopGatheringMoney.ReadOnly = true;
            this.flotTopGatheringMoney.Visible = false;
            // 
            // BottomPanel
            // 
            this.BottomPanel.BackColor = System.Drawing.Color.White;
            this.BottomPanel.Controls.Add(this.btnCancel);
            this.BottomPanel.Controls.Add(this.btnOK);
            this.BottomPanel.Controls.Add(this.lab_sumFloatMoney);
            this.BottomPanel.Controls.Add(this.lab_summoney);
            this.BottomPanel.Controls.Add(this.exTex_beforbalance);
            this.BottomPanel.Controls.Add(this.exNumberic_money);
            this.BottomPanel.Controls.Add(this.label1);
            this.BottomPanel.Controls.Add(this.lab_SumFloatMoneyPay);
            this.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.BottomPanel.Location = new System.Drawing.Point(0, 269);
            this.BottomPanel.Margin = new System.Windows.Forms.Padding(2);
            this.BottomPanel.Name = "BottomPanel";
            this.BottomPanel.Size = new System.Drawing.Size(548, 100);
            this.BottomPanel.TabIndex = 57;
            this.BottomPanel.Paint += panel3_Paint;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoSizeWithBackgroudImage = false;
            this.btnCancel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnCancel.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnCancel.BorderSize = 1F;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnCancel.DisableBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel.DisableBorderColor = System.Drawing.SystemColors.Control;
            this.btnCancel.DisabledBackgroundImage = null;
            this.btnCancel.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnCancel.DisableForeColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnCancel.GroupName = "";
            this.btnCancel.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel.HightLightBackgroundImage = null;
            this.btnCancel.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.HightLightFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnCancel.Image = null;
            this.btnCancel.IsHightLight = false;
            this.btnCancel.IsLinearGradientBack = false;
            this.btnCancel.IsRoundCorner = true;
            this.btnCancel.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel.LinearGradientScale = 1F;
            this.btnCancel.Location = new System.Drawing.Point(463, 10);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(5, 4, 5, 4);
            this.btnCancel.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnCancel.MouseDownBackgroundImage = null;
            this.btnCancel.MouseDownBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnCancel.MouseDownFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(108)))), ((int)(((byte)(116)))));
            this.btnCancel.MouseEnterBackgroundImage = null;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(78, 36);
            this.btnCancel.TabIndex = 58;
            this.btnCancel.Text = "取消(Esc)";
            this.btnCancel.TextImagePadding = 0;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel.TextWrap = true;
            this.btnCancel.Title = "";
            this.btnCancel.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnCancel.ToolTips = "";
            this.btnCancel.VKCode = ((short)(0));
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.AutoSizeWithBackgroudImage = false;
            this.btnOK.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnOK.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnOK.BorderSize = 1F;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnOK.DisableBackColor = System.Drawing.SystemColors.Control;
            this.btnOK.DisableBorderColor = System.Drawing.SystemColors.Control;
            this.btnOK.DisabledBackgroundImage = null;
            this.btnOK.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnOK.DisableForeColor = System.Drawing.SystemColors.ControlText;
            this.btnOK.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnOK.GroupName = "";
            this.btnOK.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOK.HightLightBackgroundImage = null;
            this.btnOK.HightLightBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnOK.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnOK.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnOK.Image = null;
            this.btnOK.IsHightLight = false;
            this.btnOK.IsLinearGradientBack = false;
            this.btnOK.IsRoundCorner = true;
            this.btnOK.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOK.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOK.LinearGradientScale = 1F;
            this.btnOK.Location = new System.Drawing.Point(350, 10);
            this.btnOK.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOK.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(216)))), ((int)(((byte)(229)))), ((int)(((byte)(242)))));
            this.btnOK.MouseDownBackgroundImage = null;
            this.btnOK.MouseDownBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(216)))), ((int)(((byte)(229)))), ((int)(((byte)(242)))));
            this.btnOK.MouseDownFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(108)))), ((int)(((byte)(116)))));
            this.btnOK.MouseEnterBackgroundImage = null;
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(80, 36);
            this.btnOK.TabIndex = 57;
            this.btnOK.Text = "确定(F2)";
            this.btnOK.TextImagePadding = 0;
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnOK.TextWrap = true;
            this.btnOK.Title = "";
            this.btnOK.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnOK.ToolTips = "";
            this.btnOK.VKCode = ((short)(0));
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // lab_sumFloatMoney
            // 
            this.lab_sumFloatMoney.Font = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lab_sumFloatMoney.Location = new System.Drawing.Point(140, 0);
            this.lab_sumFloatMoney.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lab_sumFloatMoney.Name = "lab_sumFloatMoney";
            this.lab_sumFloatMoney.Size = new System.Drawing.Size(80, 21);
            this.lab_sumFloatMoney.TabIndex = 56;
            // 
            // lab_summoney
            // 
            this.lab_summoney.AutoSize = true;
            this.lab_summoney.Font = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lab_summoney.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lab_summoney.Location = new System.Drawing.Point(10, 0);
            this.lab_summoney.Name = "lab_summoney";
            this.lab_summoney.Size = new System.Drawing.Size(107, 25);
            this.lab_summoney.TabIndex = 55;
            this.lab_summoney.Text = "应收金额：";
            // 
            // mainPanel
            // 
            this.mainPanel.Controls.Add(this.BottomPanel);
            this.mainPanel.Controls.Add(this.panel2);
            this.mainPanel.Controls.Add(this.panel1);
            this.mainPanel.Location = new System.Drawing.Point(22, 32);
            this.mainPanel.Margin = new System.Windows.Forms.Padding(2);
            this.mainPanel.Name = "mainPanel";
            this.mainPanel.Size = new System.Drawing.Size(548, 369);
            this.mainPanel.TabIndex = 58;
            // 
            // btnClose
            // 
            this.btnClose.AutoSizeWithBackgroudImage = false;
            this.btnClose.BackColor = System.Drawing.Color.Transparent;
            this.btnClose.BackgroundImage = global::UFIDA.Retail.GatheringReceipt.Properties.Resources.btnClose;
            this.btnClose.BorderColor = System.Drawing.Color.White;
            this.btnClose.BorderSize = 1F;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnClose.DisableBackColor = System.Drawing.SystemColors.Control;
            this.btnClose.DisableBorderColor = System.Drawing.SystemColors.Control;
            this.btnClose.DisabledBackgroundImage = null;
            this.btnClose.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnClose.DisableForeColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.GroupName = "";
            this.btnClose.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnClose.HightLightBackgroundImage = null;
            this.btnClose.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnClose.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.Image = null;
            this.btnClose.IsHightLight = false;
            this.btnClose.IsLinearGradientBack = true;
            this.btnClose.IsRoundCorner = false;
            this.btnClose.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnClose.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnClose.LinearGradientScale = 1F;
            this.btnClose.Location = new System.Drawing.Point(532, -5);
            this.btnClose.Margin = new System.Windows.Forms.Padding(2);
            this.btnClose.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnClose.MouseDownBackgroundImage = null;
            this.btnClose.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.btnClose.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnClose.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.MouseEnterBackgroundImage = null;
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(22, 26);
            this.btnClose.TabIndex = 59;
            this.btnClose.TextImagePadding = 0;
            this.btnClose.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnClose.TextWrap = true;
            this.btnClose.Title = "";
            this.btnClose.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnClose.ToolTips = "";
            this.btnClose.VKCode = ((short)(0));
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // dataGridViewImageColumn1
            // 
            this.dataGridViewImageColumn1.HeaderText = "";
            this.dataGridViewImageColumn1.Image = global::UFIDA.Retail.GatheringReceipt.Properties.Resources.btnDelete;
            this.dataGridViewImageColumn1.Name = "dataGridViewImageColumn1";
            this.dataGridViewImageColumn1.Width = 50;
            // 
            // frmConsumeBySavingCard
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.ClientSize = new System.Drawing.Size(582, 442);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.mainPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmConsumeBySavingCard";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "储值卡结算";
            this.Load += new System.EventHandler(this.frmConsumeBySavingCard_Load);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.frmConsumeBySavingCard_Paint);
            this.Shown += new System.EventHandler(this.frmConsumeBySavingCard_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmConsumeBySavingCard_FormClosed);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmConsumeBySavingCard_FormClosing);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.datavgrid)).EndInit();
            this.BottomPanel.ResumeLayout(false);
            this.BottomPanel.PerformLayout();
            this.mainPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        #region Fields (28)

        private readonly System.Drawing.Color Color_Button_ForeColor = System.Drawing.Color.Black;
        private readonly System.Drawing.Color Color_Button_BackColor = System.Drawing.Color.FromArgb(232, 247, 250);
        /// <summary>
        /// Border colour of the image drawn in CreateDeleteColumn.
        /// </summary>
        private readonly System.Drawing.Color Color_Button_BorderColor = System.Drawing.Color.FromArgb(193, 229, 241);
        private readonly System.Drawing.Color Color_Button_MouseDownBackColor = System.Drawing.Color.FromArgb(193, 229, 241);
        private readonly System.Drawing.Color Color_Grid_SelectedRowColor = System.Drawing.Color.FromArgb(251, 246, 216);
        /// <summary>
        /// Used by both the grid border and the bottom panel separator.
        /// </summary>
        private readonly System.Drawing.Color Color_Grid_BorderColor = System.Drawing.Color.FromArgb(235, 235, 235);
        private readonly System.Drawing.Color Color_Grid_AlternatingRowColor = System.Drawing.Color.FromArgb(238, 243, 249);

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.DataGridViewTextBoxColumn cardcode;
        private System.Windows.Forms.DataGridViewTextBoxColumn flotMoney;
        /// <summary>
        /// Public, so the calling form can reach the rows.
        /// </summary>
        public UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview datavgrid;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lab_SumFloatMoneyPay;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Label label2;
        private UFIDA.Retail.GatheringReceipt.UserControls.UTextBox txt_cardcode;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Panel BottomPanel;
        private System.Windows.Forms.Panel mainPanel;
        protected UFIDA.Retail.Components.UButton btnOK;
        public UFIDA.Retail.Components.UButton btnCancel;
        private UFIDA.Retail.Components.ExNumbericText exTex_beforbalance;
        private UFIDA.Retail.Components.ExNumbericText exNumberic_money;
        private UFIDA.Retail.Components.UButton btnClose;
        private System.Windows.Forms.Label lab_summoney;
        private System.Windows.Forms.Label lab_sumFloatMoney;
        private UFIDA.Retail.GatheringReceipt.UserControls.UTextBox txtGatheringCode;
        private System.Windows.Forms.DataGridViewImageColumn dataGridViewImageColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn cardacode;
        private System.Windows.Forms.DataGridViewTextBoxColumn balanceValue;
        private System.Windows.Forms.DataGridViewTextBoxColumn flaotMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrMemo;
        private System.Windows.Forms.DataGridViewImageColumn colDelete;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrSCID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fintCanWrite;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrPassword;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrBeforeMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn ftinOffLine;
        private System.Windows.Forms.DataGridViewTextBoxColumn floatDisMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrBeforeDisMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn fbitUYLCard;
        private System.Windows.Forms.DataGridViewTextBoxColumn fbitPasswordDone;
        private System.Windows.Forms.DataGridViewTextBoxColumn flotTopGatheringMoney;
        #endregion Fields

        private void datavgrid_CellValidated(object sender, DataGridViewCellEventArgs e)
        {
             string strCardcode = Tools.GetStringColumnValue(this.datavgrid["cardacode", e.RowIndex].Value);


             // Amount edits on a payment-code row are checked against its limit again. This relies
             // on grid row indexes matching table row indexes.
             if (datavgrid.Columns[e.ColumnIndex].Name.Equals("flaotMoney"))
             {
                 if (SavingcardInfo != null && SavingcardInfo.Rows.Count > 0)
                 {
                     if (CheckGatheringMoney(SavingcardInfo.Rows[e.RowIndex]))
                     {
                         SavingcardInfo.Rows[e.RowIndex]["fbitPasswordDone"] = true;
                     }
                 }
                    

             }
        }        

        private void datavgrid_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
                              
        }

        private void datavgrid_CellEnter(object sender, DataGridViewCellEventArgs e)
        {
            // Nothing happens on an empty grid or without a current cell. Otherwise the amount is
            // normalized, and the cell is opened for editing.
            if (!this.isOpenForm)
            {
                return;
            }
            if (datavgrid.Rows.Count == 0)
            {
                return;
            }
            if (datavgrid.CurrentCell == null)
            {
                return;
            }
            datavgrid_CellEnterExtraMethod(sender, e);
            // Editing starts right away, so keyboard input goes straight into the amount.
            datavgrid.BeginEdit(true);
        }
        private void datavgrid_CellEnterExtraMethod(object sender, DataGridViewCellEventArgs e)
        {
            // Same normalization as datavgrid_CellEndEdit. A change to either handler has to be
            // repeated in the other.
            this.isOpenForm = true;
            if (datavgrid.CurrentCell == null)
            {
                return;
            }
            double totalMoney = 0.0;
            double Money = 0;
            try
            {
                if (datavgrid.Columns[e.ColumnIndex].Name.Equals("flaotMoney"))
                {
                    // Reads the value being edited, not the committed one, so text still in the
                    // editor is used.
                    double fvalue = Convert.ToDouble(datavgrid[e.ColumnIndex, e.RowIndex].EditedFormattedValue);
                    // Amounts take the sign of the transaction. Refunds of a negative amount owed
                    // become negative, and refunds of a positive amount or sales become positive.
                    // For example, a refund owed -50 with 20 typed becomes -20.
                    if (_totalOweMoney < 0 && refundmentflag != false && fvalue > 0)
                    {
                        fvalue = 0 - fvalue;
                    }
                    if (_totalOweMoney > 0 && refundmentflag != false && fvalue < 0)
                    {
                        fvalue = 0 - fvalue;
                    }
                    if (refundmentflag == false && fvalue < 0)
                    {
                        fvalue = 0 - fvalue;
                    }

                    //当应付绝对值小于总消费金额绝对值
                    //控制输入金额不超过应付
                    if (Math.Abs(_totalOweMoney) < Math.Abs(fvalue))
                    {
                        // An amount larger than the whole debt is replaced by the amount owed
                        // minus datavgrid.GetLeftSumMoney().
                        fvalue = _totalOweMoney - datavgrid.GetLeftSumMoney();
                    }
                    // The column to the left of the amount holds the balance, so the order of
                    // balanceValue before flaotMoney matters.
                    totalMoney = Convert.ToDouble(datavgrid[e.ColumnIndex - 1, e.RowIndex].EditedFormattedValue);
                    //收款是考虑负数的情况
                    if (!refundmentflag)
                    {
                        // A sale is capped at the card balance. Balance 40 with 60 typed gives 40
                        // and a remaining 0. A refund adds the amount to the balance for display.
                        if (fvalue > totalMoney)
                        {
                            fvalue = totalMoney;
                        }
                        Money = totalMoney - fvalue;
                    }
                    else
                    {
                        Money = (totalMoney + Math.Abs(fvalue));
                    }
                    // The normalized value is written back formatted. Then the total label, focus
                    // and customer display are refreshed from it.
                    datavgrid[e.ColumnIndex, e.RowIndex].Value = fvalue.ToString(SysPara.FormatMoney());
                    lab_SumFloatMoneyPay.Text = GetSumValue().ToString(SysPara.FormatMoney());
                    SetTexFocus(lab_SumFloatMoneyPay.Text.Trim());
                    ShowDisplay(4, Money.ToString(SysPara.FormatMoney()), fvalue.ToString(SysPara.FormatMoney()), totalMoney.ToString(SysPara.FormatMoney()));
                }
                else
                {
                    lab_SumFloatMoneyPay.Text = GetSumValue().ToString(SysPara.FormatMoney());
                }

            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowInformation(ex.Message);
                Logger.WriteLine(ex.ToString());
            }
        }
        private void datavgrid_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            // Runs when editing ends, so whatever was typed is corrected before it stays in the
            // row.
            this.isOpenForm = true;
            if (datavgrid.CurrentCell == null)
            {
                return;
            }
            double totalMoney = 0.0;
            double Money = 0;
            try
            {
                if (datavgrid.Columns[e.ColumnIndex].Name.Equals("flaotMoney"))
                {
                    double fvalue = Convert.ToDouble(datavgrid[e.ColumnIndex, e.RowIndex].EditedFormattedValue);

                    if (_totalOweMoney < 0 && refundmentflag != false && fvalue > 0)
                    {
                        fvalue = 0 - fvalue;
                    }
                    if (_totalOweMoney > 0 && refundmentflag != false && fvalue < 0)
                    {
                        fvalue = 0 - fvalue;
                    }
                    if (refundmentflag == false && fvalue < 0)
                    {
                        fvalue = 0 - fvalue;
                    }

                    //当应付绝对值小于总消费金额绝对值
                    //控制输入金额不超过应付
                    if (Math.Abs(_totalOweMoney) < Math.Abs(fvalue))
                    {
                        fvalue = _totalOweMoney - datavgrid.GetLeftSumMoney();
                    }
                    totalMoney = Convert.ToDouble(datavgrid[e.ColumnIndex - 1, e.RowIndex].EditedFormattedValue);
                    //收款是考虑负数的情况
                    if (!refundmentflag)
                    {
                        if (fvalue > totalMoney)
                        {
                            fvalue = totalMoney;
                        }
                        Money = totalMoney - fvalue;
                    }
                    else
                    {
                        Money = (totalMoney + Math.Abs(fvalue));
                    }
                    datavgrid[e.ColumnIndex, e.RowIndex].Value = fvalue.ToString(SysPara.FormatMoney());
                    lab_SumFloatMoneyPay.Text = GetSumValue().ToString(SysPara.FormatMoney());
                    SetTexFocus(lab_SumFloatMoneyPay.Text.Trim());
                    ShowDisplay(4, Money.ToString(SysPara.FormatMoney()), fvalue.ToString(SysPara.FormatMoney()), totalMoney.ToString(SysPara.FormatMoney()));
                }
                else
                {
                    lab_SumFloatMoneyPay.Text = GetSumValue().ToString(SysPara.FormatMoney());
                }

            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowInformation(ex.Message);
                Logger.WriteLine(ex.ToString());
            }
        }
        //删除按钮列的点击处理
        private void datavgrid_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            // A click in the delete column removes the current row and refreshes the total label.
            if (datavgrid.Rows == null)
            {
                return;
            }
            if (datavgrid.Rows.Count.Equals(0))
            {
                return;
            }
            if (datavgrid.CurrentRow == null)
            { return; }
            if (datavgrid.Columns[datavgrid.CurrentCell.ColumnIndex].Name.Equals("colDelete"))
            {
                deleteRow(datavgrid.CurrentRow.Index);
                lab_SumFloatMoneyPay.Text = GetSumValue().ToString(SysPara.FormatMoney());
            }
        }

        #region Keydown-event (1)

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            string strGesture = keyData.ToString();
            // Records every key before handling, for exNumberic_money_TextLeave_1.
            keystype = keyData;
            try
            {
                // Any exception in the cases below is ignored. Cases that break instead of
                // returning still reach base.ProcessCmdKey at the end, so those keys are passed on
                // as well.
                switch (strGesture)
                {
                    case "Up":
                        // Up moves to column 3 of the previous row. On the first row it does
                        // nothing, but the key is still consumed.
                        if (datavgrid.CurrentRow.Index >= 1)
                        {
                            datavgrid.Rows[datavgrid.CurrentRow.Index - 1].Selected = true;
                            datavgrid.CurrentCell = this.datavgrid[3, datavgrid.CurrentRow.Index - 1];

                        }
                        return true;

                    case "Down":
                        if (datavgrid.Rows.Count >= datavgrid.CurrentRow.Index) //减去表头
                        {
                            datavgrid.Rows[datavgrid.CurrentRow.Index + 1].Selected = true;
                            datavgrid.CurrentCell = this.datavgrid[3, datavgrid.CurrentRow.Index + 1];

                        }
                        return true;
                    default:
                        {
                            switch (keyData)
                            {
                                case Keys.Return:
                                    {
                                        // Enter clicks OK only when OK has focus. Otherwise it
                                        // goes to the focused control, which submits the card box
                                        // through KeyPress.
                                        if (this.btnOK.Focused == true)
                                        {
                                            this.btnOK.PerformClick();
                                        }
                                        else
                                        {
                                            return base.ProcessCmdKey(ref msg, keyData);
                                        }
                                    }
                                    break;
                                case Keys.Tab:
                                    {
                                        // Tab commits the cell being edited and moves to OK.
                                        if (this.datavgrid.CurrentCell != null)
                                        {
                                            this.datavgrid.EndEdit();
                                            this.btnOK.Focus();
                                        }
                                        else
                                        {
                                            return base.ProcessCmdKey(ref msg, keyData);
                                        }
                                    }
                                    break;
                                case Keys.Escape:
                                    {
                                        this.Close();
                                    }
                                    break;
                                case Keys.F4:
                                    {
                                        // F4 jumps to the card box, matching its label's shortcut.
                                        this.txt_cardcode.Focus();
                                    }
                                    break;
                                case Keys.F2:
                                    {
                                        this.btnOK.PerformClick();
                                    }
                                    break;
                                case Keys.F3:
                                    {
                                        return base.ProcessCmdKey(ref msg, keyData);
                                    }
                                default:
                                    {
                                        return base.ProcessCmdKey(ref msg, keyData);
                                    }
                            }
                    }
                        break;
                }
            }
            catch (Exception ex)
            {

            }
            return base.ProcessCmdKey(ref msg, keyData);

        }
        #endregion
        /// <summary>
        /// 向datagrid绑定数据
        /// </summary>
        public void DataBind()
        {
            // Binding also clears the card box. If a current cell already exists, column 3 of the
            // last row becomes current.
            try
            {
                if (SavingcardInfo != null)
                {
                    this.txt_cardcode.Text = "";
                    datavgrid.DataSource = SavingcardInfo;
                    if (datavgrid.CurrentCell != null)
                    {
                        if (SavingcardInfo.Rows.Count > 0)
                        {
                            datavgrid.CurrentCell = this.datavgrid[3, SavingcardInfo.Rows.Count - 1];
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }
        }
        /// <summary>
        /// 在表格上添加一行
        /// </summary>
        /// <param name="cardacode"></param>
        /// <param name="opereatormoney"></param>
        private void AddNewRow(string cardacode, string opereatormoney, bool uylCard)
        {
            // The row takes its values from the fields set by the last validation or lookup: chip
            // ID, password, balances, offline flag and limit. The discount starts at 0 until
            // GetSumValue fills it.
            if (SavingcardInfo != null)
            {
                double YHMoney = 0;
                DataRow tmepdr = SavingcardInfo.NewRow();
                tmepdr["cardacode"] = cardacode;
                tmepdr["balanceValue"] = this.exTex_beforbalance.ControlValue;
                tmepdr["flaotMoney"] = opereatormoney;
                tmepdr["fchrMemo"] = this.strMemo;
                tmepdr["fchrSCID"] = strSCID;
                tmepdr["fintCanWrite"] = this.iCanWrite;
                tmepdr["fchrPassword"] = this.password;
                tmepdr["fchrBeforeMoney"] = this.beforeMoney;
                tmepdr["ftinOffLine"] = Tools.GetIntColumnValue(this.offLine);
                tmepdr["floatDisMoney"] = YHMoney.ToString();
                tmepdr["fchrBeforeDisMoney"] = this.beforeDisMoney;
                tmepdr["fbitUYLCard"] = uylCard;
                tmepdr["flotTopGatheringMoney"] = this.topGatheringMoney;

                
                // The row is added only when no password is needed or the password dialog returned
                // OK. It is then marked done so btnOK_Click does not ask again.
                if (CheckGatheringMoney(tmepdr))
                {
                    SavingcardInfo.Rows.Add(tmepdr);
                    tmepdr["fbitPasswordDone"] = true;
                }
                else
                { return; }
            }
        }
    }
}
