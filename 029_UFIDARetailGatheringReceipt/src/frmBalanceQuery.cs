/*
 * Shows the balance of a stored-value card and lets the operator print it. A card number comes
 * from one of three sources: a card reader polled by timer1, a burst of fast keystrokes buffered
 * in pressTempString and judged when the timer fires, or text typed into txt_cardcode and sent
 * with F2, the query button or Enter. Each source ends in SerchBalance. It asks the card-saving
 * interface for the balance online, or reads it from the card itself when the connection is down
 * and offline use is allowed. Closing the form shuts the reader and stops the timer.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.ReadCardEquipment;
using System.Drawing;
using System.Xml;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 余额查询
    /// </summary>
    public class frmBalanceQuery : System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.ToolStripStatusLabel staSquad;
        private System.Windows.Forms.ToolStripStatusLabel staOpertor;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Button btn_query;
        private System.Windows.Forms.ToolStripStatusLabel staStoreType;
        private System.Windows.Forms.ToolStripStatusLabel staNetwork;
        private System.Windows.Forms.StatusStrip myStatus;
        private UFIDA.Retail.Components.ExTextBox txt_cardcode;
        private System.Windows.Forms.Panel palSubShow;
        private System.Windows.Forms.Button but_print;
        private System.Windows.Forms.Label lblLine;
        private System.Windows.Forms.Panel panel1;
        public System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label lab_Balancesum;
        private System.Windows.Forms.Label lab_cartnumber;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Timer timer1;

        /// <summary>
        /// Filled by the reader through GetStoredCardNum and passed on to SaveAndQuery; it is reset
        /// before every device read.
        /// </summary>
        string strSCID = "";
        /// <summary>
        /// Stays true unless InitReadEquipment finds StoredCardMode "1" with no reader running.
        /// While true, the timer never turns buffered keystrokes into a query.
        /// </summary>
        bool OnlyWriteByInPutRate = true;
        /// <summary>
        /// Buffer of accepted keystrokes in StoredCardMode "1". ReadCardByEquipment empties it on
        /// each non-device tick, whether or not it was long enough to query.
        /// </summary>
        string pressTempString = "";
        BusinesOperate businesOperate = new BusinesOperate();
        /// <summary>
        /// Zero formatted with the system money format. clearall and the constructor show it as the
        /// balance placeholder.
        /// </summary>
        string DefaultValue = (0m).ToString(SysPara.FormatMoney());

        /// <summary>
        /// Last card number read by the device. A card left on the reader is not queried again on
        /// every tick; btn_query_Click resets this so the same card will be queried again.
        /// </summary>
        string strOldCard="";
        public frmBalanceQuery()
        {
            InitializeComponent();
            ApplyUIText();

            // The resource texts from ApplyUIText come first. InitStatus then overwrites the
            // status labels with formatted values, and the next lines replace the resource balance
            // text with DefaultValue.
            InitReadEquipment();
            initinfo();
            InitStatus();
            lab_Balancesum.Text = DefaultValue;
            ((Control)txt_cardcode).Select();
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. timer1 starts disabled with a 500 ms interval until InitReadEquipment
        /// or StartTime enables it.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmBalanceQuery));
            this.staSquad = new System.Windows.Forms.ToolStripStatusLabel();
            this.staOpertor = new System.Windows.Forms.ToolStripStatusLabel();
            this.btnClose = new System.Windows.Forms.Button();
            this.btn_query = new System.Windows.Forms.Button();
            this.staStoreType = new System.Windows.Forms.ToolStripStatusLabel();
            this.staNetwork = new System.Windows.Forms.ToolStripStatusLabel();
            this.myStatus = new System.Windows.Forms.StatusStrip();
            this.txt_cardcode = new UFIDA.Retail.Components.ExTextBox();
            this.palSubShow = new System.Windows.Forms.Panel();
            this.but_print = new System.Windows.Forms.Button();
            this.lblLine = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.label4 = new System.Windows.Forms.Label();
            this.lab_Balancesum = new System.Windows.Forms.Label();
            this.lab_cartnumber = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.myStatus.SuspendLayout();
            this.palSubShow.SuspendLayout();
            this.panel1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // staSquad
            // 
            this.staSquad.BackColor = System.Drawing.Color.Transparent;
            this.staSquad.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staSquad.Name = "staSquad";
            this.staSquad.Size = new System.Drawing.Size(47, 22);
            this.staSquad.Text = "班次：";
            this.staSquad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staOpertor
            // 
            this.staOpertor.BackColor = System.Drawing.Color.Transparent;
            this.staOpertor.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staOpertor.Name = "staOpertor";
            this.staOpertor.Size = new System.Drawing.Size(59, 22);
            this.staOpertor.Text = "操作员：";
            this.staOpertor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // btnClose
            // 
            this.btnClose.BackColor = System.Drawing.Color.AliceBlue;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(669, 10);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(80, 28);
            this.btnClose.TabIndex = 46;
            this.btnClose.Text = "取消(Esc)";
            this.btnClose.UseVisualStyleBackColor = false;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // btn_query
            // 
            this.btn_query.BackColor = System.Drawing.Color.AliceBlue;
            this.btn_query.Location = new System.Drawing.Point(478, 10);
            this.btn_query.Name = "btn_query";
            this.btn_query.Size = new System.Drawing.Size(80, 28);
            this.btn_query.TabIndex = 45;
            this.btn_query.Text = "查询(F2)";
            this.btn_query.UseVisualStyleBackColor = false;
            this.btn_query.Click += new System.EventHandler(this.btn_query_Click);
            // 
            // staStoreType
            // 
            this.staStoreType.BackColor = System.Drawing.SystemColors.Control;
            this.staStoreType.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staStoreType.Name = "staStoreType";
            this.staStoreType.Size = new System.Drawing.Size(71, 22);
            this.staStoreType.Text = "门店类型：";
            // 
            // staNetwork
            // 
            this.staNetwork.BackColor = System.Drawing.SystemColors.Control;
            this.staNetwork.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staNetwork.Name = "staNetwork";
            this.staNetwork.Size = new System.Drawing.Size(71, 22);
            this.staNetwork.Text = "网络状况：";
            this.staNetwork.Visible = false;
            // 
            // myStatus
            // 
            this.myStatus.AutoSize = false;
            this.myStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.staSquad,
            this.staOpertor,
            this.staStoreType,
            this.staNetwork});
            this.myStatus.Location = new System.Drawing.Point(0, 184);
            this.myStatus.Name = "myStatus";
            this.myStatus.Size = new System.Drawing.Size(772, 27);
            this.myStatus.SizingGrip = false;
            this.myStatus.TabIndex = 44;
            this.myStatus.Text = "statusStrip1";
            // 
            // txt_cardcode
            // 
            this.txt_cardcode.AllowChars = "";
            this.txt_cardcode.AllowSpace = false;
            this.txt_cardcode.AutoCaptionWidth = true;
            this.txt_cardcode.AutoTitleWidth = "True";
            this.txt_cardcode.BackText = null;
            this.txt_cardcode.Caption = "卡    号:";
            this.txt_cardcode.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txt_cardcode.ColSpan = 1;
            this.txt_cardcode.DenyChars = null;
            this.txt_cardcode.EnableControl = "True";
            ((System.Windows.Forms.Control)this.txt_cardcode).ForeColor = System.Drawing.SystemColors.ControlText;
            this.txt_cardcode.InincludedSQL = "";
            ((System.Windows.Forms.Control)this.txt_cardcode).Location = new System.Drawing.Point(13, 18);
            this.txt_cardcode.MaxReadLength = 3;
            ((System.Windows.Forms.Control)this.txt_cardcode).Name = "txt_cardcode";
            this.txt_cardcode.PasswordChar = "\0";
            this.txt_cardcode.QueryValue = "";
            ((System.Windows.Forms.Control)this.txt_cardcode).Size = new System.Drawing.Size(445, 21);
            this.txt_cardcode.SupportSwipe = false;
            ((System.Windows.Forms.Control)this.txt_cardcode).TabIndex = 39;
            this.txt_cardcode.TextAlign = "left";
            this.txt_cardcode.TextDataType = "text";
            this.txt_cardcode.TextImeMode = "Disable";
            this.txt_cardcode.TextMaxLen = "50";
            this.txt_cardcode.TimeInterval = 300;
            this.txt_cardcode.ToolTips = "卡    号:";
            this.txt_cardcode.Validation = false;
            ((System.Windows.Forms.Control)this.txt_cardcode).Leave += new System.EventHandler(this.txt_cardcode_Leave);
            // 
            // palSubShow
            // 
            this.palSubShow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.palSubShow.Controls.Add(this.but_print);
            this.palSubShow.Controls.Add(this.btnClose);
            this.palSubShow.Controls.Add(this.btn_query);
            this.palSubShow.Location = new System.Drawing.Point(0, 2);
            this.palSubShow.Name = "palSubShow";
            this.palSubShow.Size = new System.Drawing.Size(770, 54);
            this.palSubShow.TabIndex = 36;
            // 
            // but_print
            // 
            this.but_print.BackColor = System.Drawing.Color.AliceBlue;
            this.but_print.Location = new System.Drawing.Point(574, 10);
            this.but_print.Name = "but_print";
            this.but_print.Size = new System.Drawing.Size(80, 28);
            this.but_print.TabIndex = 47;
            this.but_print.Text = "打印(F3)";
            this.but_print.UseVisualStyleBackColor = false;
            this.but_print.Click += new System.EventHandler(this.but_print_Click);
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(2, 65);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(768, 2);
            this.lblLine.TabIndex = 38;
            // 
            // panel1
            // 
            this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.panel1.Controls.Add(this.tableLayoutPanel1);
            this.panel1.Location = new System.Drawing.Point(2, 73);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(768, 104);
            this.panel1.TabIndex = 45;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.BackColor = System.Drawing.SystemColors.ControlText;
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 199F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.label4, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.lab_Balancesum, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.lab_cartnumber, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.label3, 0, 0);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.ForeColor = System.Drawing.Color.Lime;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(764, 100);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // label4
            // 
            this.label4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label4.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.label4.Location = new System.Drawing.Point(3, 50);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(193, 50);
            this.label4.TabIndex = 10;
            this.label4.Text = "余     额：";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lab_Balancesum
            // 
            this.lab_Balancesum.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lab_Balancesum.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lab_Balancesum.Location = new System.Drawing.Point(202, 50);
            this.lab_Balancesum.Name = "lab_Balancesum";
            this.lab_Balancesum.Size = new System.Drawing.Size(559, 50);
            this.lab_Balancesum.TabIndex = 9;
            this.lab_Balancesum.Text = "0.00";
            this.lab_Balancesum.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lab_cartnumber
            // 
            this.lab_cartnumber.AutoSize = true;
            this.lab_cartnumber.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lab_cartnumber.Font = new System.Drawing.Font("Times New Roman", 20F, System.Drawing.FontStyle.Bold);
            this.lab_cartnumber.Location = new System.Drawing.Point(202, 0);
            this.lab_cartnumber.Name = "lab_cartnumber";
            this.lab_cartnumber.Size = new System.Drawing.Size(559, 50);
            this.lab_cartnumber.TabIndex = 8;
            this.lab_cartnumber.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label3.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label3.Location = new System.Drawing.Point(3, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(193, 50);
            this.label3.TabIndex = 7;
            this.label3.Text = "卡     号:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // timer1
            // 
            this.timer1.Interval = 500;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // frmBalanceQuery
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.ClientSize = new System.Drawing.Size(772, 211);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.myStatus);
            this.Controls.Add(this.txt_cardcode);
            this.Controls.Add(this.lblLine);
            this.Controls.Add(this.palSubShow);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmBalanceQuery";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "余额查询";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmBalanceQuery_FormClosing);
            this.myStatus.ResumeLayout(false);
            this.myStatus.PerformLayout();
            this.palSubShow.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
        }


        #region 初始化读卡设备

        ReadCardBaseFactory cardcom;
        IReadCardBase Icardcom;
        /// <summary>
        /// True only when OpenEquipment succeeded; it is cleared after a slow empty read. Both
        /// SerchBalance and FormClosing check it before touching the reader.
        /// </summary>
        bool isopenReadEquipment = false;
        // 是否初始化时定时器允许查询 属性为true时定时器可用
        bool TimerTranFlag = false;

        /// <summary>
        /// 初始化读卡设备
        /// </summary>
        public void InitReadEquipment()
        {
            // Any exception is swallowed so the form still opens. If it happens before the last
            // two lines, the KeyPress handler is never attached.
            try
            {
                cardcom = new ReadCardBaseFactory();
                Icardcom = cardcom.GetInstance();
                isopenReadEquipment = Icardcom.OpenEquipment();

                // A working reader starts polling at once, and TimerTranFlag lets the first tick
                // through.
                if (isopenReadEquipment == true)
                {
                    timer1.Enabled = true;
                    TimerTranFlag = true;
                }

                // In modes "1" and "3" the box is read-only while the reader polls. Mode "3" is
                // also read-only without a reader. Mode "1" without a reader switches to
                // keystroke-speed detection instead; every other mode leaves the box editable.
                if (Tools.GetStringSysPara("StoredCardMode") == "1" || Tools.GetStringSysPara("StoredCardMode") == "3")
                {
                    if (timer1.Enabled)
                    {
                        txt_cardcode.TextBox.ReadOnly = true;
                    }
                    else if (Tools.GetStringSysPara("StoredCardMode") == "3")
                    {
                        txt_cardcode.TextBox.ReadOnly = true;
                    }
                    else if (Tools.GetStringSysPara("StoredCardMode") != "3")
                    {
                        businesOperate.GetReadConfig();
                        this.txt_cardcode.TextBox.BackColor = SystemColors.Control;
                        OnlyWriteByInPutRate = false;
                    }
                }

                this.txt_cardcode.TextBox.ContextMenu = new ContextMenu();
                this.txt_cardcode.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
            }
            catch
            {
            }
        }

        /// <summary>
        /// In mode "1", letters and digits accepted by IsNumbOrChart go into pressTempString and
        /// are swallowed, so the box stays empty. Backspace passes through, and Enter passes
        /// through only once the buffer holds something. In other modes, only Enter, Backspace and
        /// accepted characters reach the box.
        /// </summary>
        private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {

            e.Handled = false;
            if (Tools.GetStringSysPara("StoredCardMode") == "1")
            {
                // The first key of a burst starts the timer; its interval is the window in which
                // the whole card number must arrive.
                StartTime();
                if (e.KeyChar.ToString() == "\b")
                {
                    return;
                }
                if (e.KeyChar.ToString() == "\r" && pressTempString != "")
                {
                    return;
                }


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
                if (e.KeyChar.ToString() == "\r" || e.KeyChar.ToString() == "\b")
                {
                    return;
                }
                e.Handled = !BusinesOperate.IsNumbOrChart(e.KeyChar.ToString());
            }



        }


        /// <summary>
        /// 开启定时器
        /// </summary>
        public void StartTime()
        {
            // Calls during an active burst change nothing, so the window is measured from the
            // first key. Setting TimerTranFlag lets the next tick run.
            if (timer1.Enabled == true) { return; }
            else
            {
                timer1.Enabled = true;
                TimerTranFlag = true;
                timer1.Interval = businesOperate.TimeInterval;
            }

        }

        /// <summary>
        /// 定时器
        /// </summary>
        void timer1_Tick(object sender, EventArgs e)
        {

            // TimerTranFlag is cleared before the read, so ticks that fire while a read or its
            // message box is still running do nothing.
            if (TimerTranFlag == true)
            {
                TimerTranFlag = false;
                ReadCardByEquipment();
            }



        }

        /// <summary>
        /// 通过设备读卡
        /// </summary>
        private void ReadCardByEquipment()
        {
            // Cleared first so a failed read never sends a previous card's value to SaveAndQuery.
            strSCID = "";

            if (isopenReadEquipment == true)
            {
                if (Icardcom != null)
                {
                    DateTime startime = DateTime.Now;
                    string CardCode = ""; 
                    Icardcom.GetStoredCardNum(ref strSCID, ref  CardCode);

                    DateTime endtime = DateTime.Now;
                    if (CardCode != "")
                    {
                        if (CardCode != strOldCard)
                        {
                            Icardcom.Equipmentbeep(10);

                            // The number is put into the box before SerchBalance because
                            // SerchBalance validates the box text, not its argument. The box is
                            // emptied again afterwards.
                            txt_cardcode.TextBox.Text = CardCode;
                            strOldCard = CardCode;
                            SerchBalance(CardCode);
                            txt_cardcode.TextBox.Text = "";
                        }
                    }
                    else
                    {
                        // A read that returned no card and took too long turns off the reader
                        // flag. The operator is then asked whether to stop the timer, and
                        // answering Yes disables it.
                        int sencond = endtime.Minute - startime.Minute;
                        int i = endtime.Second - startime.Second;
                        if (i > 2 || sencond > 1)
                        {
                            isopenReadEquipment = false;
                            if (System.Windows.Forms.DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047, MessageBoxDefaultButton.Button1))
                            {
                                timer1.Enabled = false;
                            }
                        }
                    }

                }

                // Re-arms the tick guard after each device read, so the reader keeps being polled.
                TimerTranFlag = true;
            }
            else if (OnlyWriteByInPutRate == false) //是否通过按键速度判断是刷卡
            {
                // A burst counts as a swipe only if its length reaches
                // businesOperate.MaxReadLength by the time the timer fires. With a limit of 8, ten
                // characters are queried and three are thrown away. Either way the buffer is
                // cleared and the timer stops until the next key.
                if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= businesOperate.MaxReadLength)
                {
                    txt_cardcode.TextBox.Text = pressTempString;
                    Logger.WriteLine("KeyPress按建值:   " + pressTempString);

                    SerchBalance(pressTempString);
                    txt_cardcode.TextBox.Text = "";
                }
                pressTempString = "";
                timer1.Enabled = false;
            }
        }

        #endregion

        #region 界面样式
        /// <summary>
        /// Panel colours come from the Root/颜色控制 element of the receipt template under DataPath,
        /// falling back to the plain template file. Without the element, black on lime is used. A
        /// parse error skips the assignment and leaves the designer colours.
        /// </summary>
        public void initinfo()
        {
            string template = "单据_零售单模板";
            XmlDocument doc = new XmlDocument();
            string file = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), template);
            if (!System.IO.File.Exists(file))
            {
                file = string.Format(@"{0}\xml\Receipt\单据_零售单.xml", Tools.GetStringSysPara("DataPath"));
            }
            doc.Load(file);

            Color BackColor = Color.Black;
            Color ForeColor = Color.Lime;
            try
            {
                XmlElement element = doc.SelectSingleNode("Root/颜色控制") as XmlElement;
                if (element != null)
                {
                    BackColor = GetColorFromString(Tools.GetStringAttribute(element, "BackColor"));
                    ForeColor = GetColorFromString(Tools.GetStringAttribute(element, "ForeColor"));
                }
                this.tableLayoutPanel1.BackColor = BackColor;
                this.tableLayoutPanel1.ForeColor = ForeColor;
            }
            catch
            {
            }
        }
        #endregion

        #region 设置系统颜色
        /// <summary>
        /// 设置系统颜色
        /// </summary>
        /// <param name="colorValue">设置颜色值</param>
        /// <returns></returns>
        private Color GetColorFromString(string colorValue)
        {
            // An empty value gives Transparent, a value without commas is a colour name, and
            // "255,0,0" gives FromArgb(255,0,0). Any other comma count, such as "1,2", gives
            // Transparent. A non-numeric part makes int.Parse throw to the caller.
            if (colorValue.Length == 0) return Color.Transparent;
            if (colorValue.IndexOf(',') == -1) return Color.FromName(colorValue);
            string[] colors = colorValue.Split(',');
            if (colors.Length == 3) return Color.FromArgb(int.Parse(colors[0]), int.Parse(colors[1]), int.Parse(colors[2]));
            return Color.Transparent;
        }
        #endregion

        #region 初始化页面状态

        /// <summary>
        /// 页面初始化加载
        /// </summary>
        private void InitStatus()
        {
            staSquad.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0041, Tools.GetStringSysPara("班次名称"));
            staOpertor.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0043, Tools.GetStringSysPara("操作员名称"));
            staStoreType.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0044, Tools.GetStringSysPara("StoreType"));
            staNetwork.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0045, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0046);
        }
        #endregion


        /// <summary>
        /// Holds the last key seen by ProcessCmdKey; txt_cardcode_Leave uses it to tell an Enter
        /// from a mouse or Tab exit.
        /// </summary>
        Keys keystype;
        /// <summary>
        /// 快捷键
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="keyData"></param>
        /// <returns></returns>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            keyData.ToString();
            keystype = keyData;
            switch (keyData)
            {
                case Keys.Escape: btnClose.PerformClick(); break;
                case Keys.F2: this.btn_query.PerformClick(); break;
                case Keys.F3: this.but_print.PerformClick(); break;
            }
            // The keys are still passed to the base class after the button clicks, so normal
            // handling such as the Cancel button's Esc is kept.
            return base.ProcessCmdKey(ref msg, keyData);
        }
        #region 按钮事件

        #region 查询按钮
        private void btn_query_Click(object sender, EventArgs e)
        {
            strOldCard = "";
            SerchBalance(this.txt_cardcode.TextBox.Text.Trim());
            this.txt_cardcode.TextBox.Text = "";
        }
        /// <summary>
        /// 清除卡码
        /// </summary>
        private void ClearValue()
        {
            this.txt_cardcode.TextBox.Text = "";
            this.txt_cardcode.TextBox.Focus();

        }
        #endregion

        #region 取消按钮
        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }
        #endregion

        #region 打印功能按钮
        /// <summary>
        /// 打印查询结果
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void but_print_Click(object sender, EventArgs e)
        {
            // lab_cartnumber is filled only by a query that found the card, so printing needs a
            // successful query first.
            if (lab_cartnumber.Text.Trim() == "")
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0190);
                return;
            }
            BusinesOperate.PrintBalance(lab_cartnumber.Text.Trim(), lab_Balancesum.Text.Trim());
        }
        #endregion

        #endregion
  

        #region 查询
        /// <summary>
        /// 查询余额
        /// </summary>
        public Boolean SerchBalance(string cardcodes)
        {
            // The display is cleared first, so every failed path leaves an empty card number and a
            // zero balance.
            bool flag = false;
            clearall();
            this.txt_cardcode.TextBox.Focus();
            if (string.IsNullOrEmpty(cardcodes))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0191);
                return flag;
            }
            // The box text is checked here, not cardcodes, so callers must put the number into the
            // box before calling.
            if (!(BusinesOperate.IsNumbOrChart(this.txt_cardcode.TextBox.Text.Trim())))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0009);
                return flag;
            }
            // Offline, the balance is read from the card on the reader, and -1 means that read
            // failed. This path is blocked when AllowUseStoredCardOffLine is off, and a message is
            // shown when no reader is open.
            if (!(InTerfaceCartSavingOperater.IsConnecttion()))
            {
                if (!SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0205);
                    return flag;
                }
                if (isopenReadEquipment && Icardcom != null)
                {
                    decimal balancesum = Icardcom.GetStoredCardMoney();
                    if (balancesum != -1)
                    {
                        lab_cartnumber.Text = cardcodes;
                        this.lab_Balancesum.Text = balancesum.ToString(SysPara.FormatMoney());
                        ClearValue();
                        flag = true;
                        return flag;
                    }
                    else
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0148);
                        return flag;
                    }
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010);
                    return flag;
                }
            }
            try
            {
                string message = "";
                string strKL = "False";

                // Queried online; a non-empty message is treated as an error from the interface,
                // and an empty first table means the card was not found.
                DataSet dsone = InTerfaceCartSavingOperater.SaveAndQuery(business.OperateType.查询, cardcodes, 0, "", "", "", "", "", null, ref message, strSCID, strKL);

                if (message != "")
                {
                    RetailMessageBox.ShowExclamation(message);
                    return flag;
                }
                if (dsone == null || dsone.Tables[0].Rows.Count == 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0192);
                    ClearValue();
                    return flag;
                }
                if (dsone.Tables[0].Columns.Contains("flotAmount"))
                {
                    lab_cartnumber.Text = cardcodes;
                    decimal balancesum;
                    // If flotAmount does not parse, the balance stays 0.
                    decimal.TryParse(Tools.GetStringColumnValue(dsone.Tables[0].Rows[0]["flotAmount"]), out balancesum);
                    // With a reader and offline use allowed, the lower of the server and card
                    // balances is shown. For example, 120.00 on the server and 100.00 on the card
                    // shows 100.00.
                    if (isopenReadEquipment && SysPara.GetBoolean("AllowUseStoredCardOffLine") && Icardcom != null)
                    {
                        decimal holdBalanceSum = Icardcom.GetStoredCardMoney();
                        if (holdBalanceSum != -1 && holdBalanceSum < balancesum)
                        {
                            balancesum = holdBalanceSum;
                        }
                    }
                    this.lab_Balancesum.Text = balancesum.ToString(SysPara.FormatMoney());
                    ClearValue();
                    flag = true;
                    return flag;
                }
                // A result without a flotAmount column returns false silently and leaves the
                // display cleared.
                return flag;

            }
            catch (Exception ex)
            {
                // Any exception, including a data set with no tables, shows a generic message and
                // is logged; the method then returns false.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0193);
                Logger.WriteLine(ex.Message);
            }
            return flag;
        }
        #endregion

        #region 按回车处理
        public void clearall()
        {
            lab_Balancesum.Text = this.DefaultValue;
            lab_cartnumber.Text = "";
        }
        #endregion

        /// <summary>
        /// Queries only when focus left the box through Enter and the box is not empty, then
        /// returns focus so the next number can be typed.
        /// </summary>
        private void txt_cardcode_Leave(object sender, EventArgs e)
        {
            if (this.keystype == Keys.Return && this.txt_cardcode.TextBox.Text.Trim() != "")
            {
                SerchBalance(this.txt_cardcode.TextBox.Text.Trim());
                this.txt_cardcode.TextBox.Text = "";
                this.txt_cardcode.TextBox.Focus();
            }


        }

        private void frmBalanceQuery_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The reader is closed only if it was opened, and close errors are ignored so the form
            // can still close. The timer is then stopped so no tick runs against a closed reader.
            if (Icardcom != null)
            {
                try
                {
                    if (isopenReadEquipment == true)
                        Icardcom.CloseAllEuipment();
                }
                catch
                {
                }
            }

            this.timer1.Enabled = false;

        }

        /// <summary>
        /// Replaces the designer's text with resource strings. The constructor calls it before
        /// InitStatus and the DefaultValue assignment, which overwrite some of these labels.
        /// </summary>
        private void ApplyUIText()
        {
            this.staSquad.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_staSquad_Text;
            this.staOpertor.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_staOpertor_Text;
            this.btnClose.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_btnClose_Text;
            this.btn_query.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_btn_query_Text;
            this.staStoreType.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_staStoreType_Text;
            this.staNetwork.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_staNetwork_Text;
            this.myStatus.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_myStatus_Text;
            this.txt_cardcode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_txt_cardcode_Caption;
            this.txt_cardcode.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_txt_cardcode_ToolTips;
            this.but_print.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_but_print_Text;
            this.label4.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_label4_Text;
            this.lab_Balancesum.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_lab_Balancesum_Text;
            this.label3.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_label3_Text;
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmBalanceQuery_Text;
        }

    }
}
