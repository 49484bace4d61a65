/*
 * Records the serial numbers for one row of a host grid's detail table and writes them back into
 * the DataSet behind that grid. The constructor reads the grid's DataSource and CurrentRowIndex by
 * reflection. Load then runs Init, which builds a working table (dtInputedSN) bound to dgvSN,
 * loads the serial rows already stored for the current detail row, and looks up the item's price.
 * Single entry, range entry and check entry each add or mark rows in the working table.
 * CheckInputSerialNos merges the row states of the working table into the shared serial table and
 * updates the detail row. The previous and next buttons commit, move to another detail row whose
 * item uses serial numbers, and run Init again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Configuration;
using System.Windows.Forms;

using Crownwood.DotNetMagic.Forms;
using UFIDA.U8.Portal.Controls;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

using Crownwood.DotNetMagic.Docking;
using Crownwood.DotNetMagic.Controls;


namespace UFIDA.Retail.Components
{
	/// <summary>
	/// frmSerialNo 序列号录入窗体
	/// </summary>
    public class frmSerialNo : Form
	{
        private System.ComponentModel.IContainer components;
        public ExTextBox txtSN;
		private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.GroupBox groupBox2;
        private ExTextBox txtEndSN;
        private UDataGridView dgvSN;
        private System.Windows.Forms.Label lblInfo;
        private UButton btnPri;
        private UButton btnNext;
        private ExTextBox txtStartSN;
        private ExTextBox txtCheckSN;
        private Crownwood.DotNetMagic.Controls.TabControl tabInPut;
        private Crownwood.DotNetMagic.Controls.TabPage tabPage1;
        private Crownwood.DotNetMagic.Controls.TabPage tabPage2;
        private Crownwood.DotNetMagic.Controls.TabPage tabPage3;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrReceiptID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrReceiptDetailID;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrSN;
        private System.Windows.Forms.DataGridViewCheckBoxColumn fbitCheck;
        private System.Windows.Forms.DataGridViewTextBoxColumn fchrErrorInfo;
        private System.Windows.Forms.DataGridViewImageColumn fchrDelete;
        private System.Windows.Forms.Label lblInfo3;
        private System.Windows.Forms.Label lblInfo2;
        private System.Windows.Forms.Panel panel1;
        private UButton btnQuit;
        private UButton btnFinish;

        /// <summary>
        /// Called after a commit only when the detail row is a gift token; it receives the current
        /// detail row index.
        /// </summary>
        public ReCalcItemPrice ReCalcItemPriceHandler;
        /// <summary>
        /// Host grid, reached only through reflection: it must expose a public DataSource property
        /// and a CurrentRowIndex property that can be read and written.
        /// </summary>
        private Control ctlGrid;
        /// <summary>
        /// DataSet that holds both the detail table and the serial table. It is the grid's own
        /// DataSource, or the DataSet of the DataTable the grid is bound to.
        /// </summary>
        private DataSet dsDataSource;
        /// <summary>
        /// Detail table named by ApplicationConstraints.DetailTableName; intCurrentRowIndex picks
        /// the row being edited.
        /// </summary>
        private DataTable dtDetail;
        /// <summary>
        /// Shared serial table of the DataSet. Each of its rows links to a detail row through
        /// fchrReceiptDetailID, which holds the value of the detail row's strDetailPrimaryKey
        /// column.
        /// </summary>
        private DataTable dtSerialNo;
        /// <summary>
        /// Working table for the current detail row, bound to dgvSN. Its Added, Modified and
        /// Deleted row states tell CheckInputSerialNos what to copy into dtSerialNo.
        /// </summary>
        private DataTable dtInputedSN;
        private string strDetailPrimaryKey;
        /// <summary>
        /// Required serial length, read from Item.fintSerialNoLen. A value of zero or less turns
        /// off the length checks in CheckSerialNo and BatchInputSN.
        /// </summary>
        private int intSNLenth;
        private int intCurrentRowIndex;
        /// <summary>
        /// When true, a commit sets the detail quantity to the number of serials. When false, the
        /// number of serials may not exceed the absolute value of the quantity.
        /// </summary>
        private bool blnCanQuantityChangeable;
        private bool bIsGiftToken;
        /// <summary>
        /// Current price at the bill date, fetched in Init and written to flotQuotePrice on commit
        /// under the conditions checked there.
        /// </summary>
        private double QuotePrice;
        /// <summary>
        /// Read only in the Load handler, so it must be set before the form is shown.
        /// </summary>
        private bool blnNotDisplayButton;

        #region Method.protected.override

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        #endregion

        #region Componect.Designer

        /// <summary>
        /// Builds three areas: info labels with previous and next buttons docked at the top, the
        /// input tabs over the serial grid filling the middle, and finish and quit buttons docked
        /// at the bottom. Captions set here are replaced by ApplyUIText, and the label texts are
        /// replaced again by SetInfo.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources =
                new System.ComponentModel.ComponentResourceManager(typeof(frmSerialNo));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.btnNext = new UButton();
            this.btnPri = new UButton();
            this.lblInfo3 = new System.Windows.Forms.Label();
            this.lblInfo2 = new System.Windows.Forms.Label();
            this.lblInfo = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.tabInPut = new Crownwood.DotNetMagic.Controls.TabControl();
            this.tabPage1 = new Crownwood.DotNetMagic.Controls.TabPage();
            this.txtSN = new ExTextBox();
            this.tabPage2 = new Crownwood.DotNetMagic.Controls.TabPage();
            this.txtStartSN = new ExTextBox();
            this.txtEndSN = new ExTextBox();
            this.tabPage3 = new Crownwood.DotNetMagic.Controls.TabPage();
            this.txtCheckSN = new ExTextBox();
            this.dgvSN = new UDataGridView();
            this.fchrID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrReceiptID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrReceiptDetailID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrSN = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitCheck = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.fchrDelete = new System.Windows.Forms.DataGridViewImageColumn();
            this.fchrErrorInfo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnFinish = new UButton();
            this.btnQuit = new UButton();
            this.groupBox4.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.tabInPut.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.tabPage3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvSN)).BeginInit();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            //
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.btnNext);
            this.groupBox4.Controls.Add(this.btnPri);
            this.groupBox4.Controls.Add(this.lblInfo3);
            this.groupBox4.Controls.Add(this.lblInfo2);
            this.groupBox4.Controls.Add(this.lblInfo);
            this.groupBox4.Dock = System.Windows.Forms.DockStyle.Top;
            this.groupBox4.Location = new System.Drawing.Point(0, 0);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(619, 96);
            this.groupBox4.TabIndex = 8;
            this.groupBox4.TabStop = false;
            //
            // btnNext
            // 
            this.btnNext.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnNext.AutoSizeWithBackgroudImage = false;
            this.btnNext.BackColor = System.Drawing.Color.Transparent;
            this.btnNext.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnNext.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnNext.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.BorderSize = 1F;
            this.btnNext.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnNext.DisabledBackgroundImage = null;
            this.btnNext.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnNext.GroupName = "";
            this.btnNext.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnNext.HightLightBackgroundImage = null;
            this.btnNext.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnNext.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.Image = null;
            this.btnNext.IsHightLight = false;
            this.btnNext.IsLinearGradientBack = false;
            this.btnNext.IsRoundCorner = false;
            this.btnNext.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnNext.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnNext.LinearGradientScale = 1F;
            this.btnNext.Location = new System.Drawing.Point(524, 54);
            this.btnNext.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNext.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnNext.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnNext.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnNext.MouseEnterBackgroundImage = null;
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(92, 37);
            this.btnNext.TabIndex = 10;
            this.btnNext.Text = "下一行(&N)";
            this.btnNext.TextImagePadding = 0;
            this.btnNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnNext.TextWrap = true;
            this.btnNext.Title = "";
            this.btnNext.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnNext.ToolTips = "";
            this.btnNext.VKCode = 0;
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            //
            // btnPri
            // 
            this.btnPri.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPri.AutoSizeWithBackgroudImage = false;
            this.btnPri.BackColor = System.Drawing.Color.Transparent;
            this.btnPri.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnPri.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnPri.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.BorderSize = 1F;
            this.btnPri.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnPri.DisabledBackgroundImage = null;
            this.btnPri.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnPri.GroupName = "";
            this.btnPri.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnPri.HightLightBackgroundImage = null;
            this.btnPri.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnPri.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.Image = null;
            this.btnPri.IsHightLight = false;
            this.btnPri.IsLinearGradientBack = false;
            this.btnPri.IsRoundCorner = false;
            this.btnPri.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnPri.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnPri.LinearGradientScale = 1F;
            this.btnPri.Location = new System.Drawing.Point(524, 12);
            this.btnPri.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPri.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnPri.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnPri.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnPri.MouseEnterBackgroundImage = null;
            this.btnPri.Name = "btnPri";
            this.btnPri.Size = new System.Drawing.Size(92, 37);
            this.btnPri.TabIndex = 9;
            this.btnPri.Text = "上一行(&P)";
            this.btnPri.TextImagePadding = 0;
            this.btnPri.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnPri.TextWrap = true;
            this.btnPri.Title = "";
            this.btnPri.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnPri.ToolTips = "";
            this.btnPri.VKCode = 0;
            this.btnPri.Click += new System.EventHandler(this.btnPri_Click);
            //
            // lblInfo3
            // 
            this.lblInfo3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblInfo3.Font = new System.Drawing.Font("宋体", 9F);
            this.lblInfo3.Location = new System.Drawing.Point(16, 69);
            this.lblInfo3.Name = "lblInfo3";
            this.lblInfo3.Size = new System.Drawing.Size(495, 12);
            this.lblInfo3.TabIndex = 0;
            this.lblInfo3.Text = "电脑\r\n\r\n";
            //
            // lblInfo2
            // 
            this.lblInfo2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblInfo2.Font = new System.Drawing.Font("宋体", 9F);
            this.lblInfo2.Location = new System.Drawing.Point(16, 45);
            this.lblInfo2.Name = "lblInfo2";
            this.lblInfo2.Size = new System.Drawing.Size(495, 12);
            this.lblInfo2.TabIndex = 0;
            this.lblInfo2.Text = "电脑\r\n\r\n";
            //
            // lblInfo
            // 
            this.lblInfo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.lblInfo.Font = new System.Drawing.Font("宋体", 9F);
            this.lblInfo.Location = new System.Drawing.Point(16, 21);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(495, 12);
            this.lblInfo.TabIndex = 0;
            this.lblInfo.Text = "电脑\r\n\r\n";
            //
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.tabInPut);
            this.groupBox2.Controls.Add(this.dgvSN);
            this.groupBox2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.groupBox2.Location = new System.Drawing.Point(0, 96);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Padding = new System.Windows.Forms.Padding(0);
            this.groupBox2.Size = new System.Drawing.Size(619, 358);
            this.groupBox2.TabIndex = 0;
            this.groupBox2.TabStop = false;
            //
            // tabInPut
            // 
            this.tabInPut.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.tabInPut.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.tabInPut.Customize = false;
            this.tabInPut.HotTextColor = System.Drawing.SystemColors.ControlText;
            this.tabInPut.Location = new System.Drawing.Point(3, 9);
            this.tabInPut.Multiline = true;
            this.tabInPut.Name = "tabInPut";
            this.tabInPut.OfficeDockSides = false;
            this.tabInPut.ShowCloseButton = false;
            this.tabInPut.ShowTabPageClose = true;
            this.tabInPut.Size = new System.Drawing.Size(613, 84);
            this.tabInPut.Style = (Crownwood.DotNetMagic.Common.VisualStyle)3;
            this.tabInPut.TabIndex = 1;
            this.tabInPut.TabPages.AddRange(new Crownwood.DotNetMagic.Controls.TabPage[] {
                                                                                              this.tabPage1,
                                                                                              this.tabPage2,
                                                                                              this.tabPage3});
            this.tabInPut.SelectedIndex = 1;
            this.tabInPut.TextTips = true;
            this.tabInPut.SelectionChanged += new Crownwood.DotNetMagic.Controls.SelectTabHandler(this.tabInPut_Selected);
            //
            // tabPage1
            // 
            this.tabPage1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.tabPage1.Controls.Add(this.txtSN);
            this.tabPage1.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabPage1.ImageList")));
            this.tabPage1.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabPage1.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabPage1.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabPage1.ISDeskPage = false;
            this.tabPage1.Location = new System.Drawing.Point(0, 35);
            this.tabPage1.MOUSEMove = false;
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.SelectBackColor = System.Drawing.Color.Empty;
            this.tabPage1.Selected = false;
            this.tabPage1.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabPage1.SelectTextColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.tabPage1.Size = new System.Drawing.Size(613, 49);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Title = "单条录入";
            this.tabPage1.ToolTip = "Page";
            //
            // txtSN
            // 
            this.txtSN.AllowChars = "";
            this.txtSN.AllowSpace = false;
            this.txtSN.AutoCaptionWidth = true;
            this.txtSN.AutoTitleWidth = "True";
            this.txtSN.BackText = null;
            this.txtSN.Caption = "录入序列号：";
            this.txtSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtSN.ColSpan = 1;
            this.txtSN.DenyChars = "";
            this.txtSN.EnableControl = "True";
            this.txtSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtSN.InincludedSQL = "";
            this.txtSN.Location = new System.Drawing.Point(10, 14);
            this.txtSN.MaxReadLength = 3;
            this.txtSN.Name = "txtSN";
            this.txtSN.PasswordChar = "\0";
            this.txtSN.QueryValue = "";
            this.txtSN.Size = new System.Drawing.Size(480, 21);
            this.txtSN.SupportSwipe = false;
            this.txtSN.TabIndex = 2;
            this.txtSN.TextAlign = "left";
            this.txtSN.TextDataType = "text";
            this.txtSN.TextImeMode = "NoControl";
            this.txtSN.TextMaxLen = "200";
            this.txtSN.TimeInterval = 300;
            this.txtSN.Validation = false;
            this.txtSN.TextKeyDown += new CustomEventHandler(this.txtSN_KeyDown);
            //
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.txtStartSN);
            this.tabPage2.Controls.Add(this.txtEndSN);
            this.tabPage2.ImageIndex = 1;
            this.tabPage2.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabPage2.ImageList")));
            this.tabPage2.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabPage2.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabPage2.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabPage2.ISDeskPage = false;
            this.tabPage2.Location = new System.Drawing.Point(0, 35);
            this.tabPage2.MOUSEMove = false;
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.SelectBackColor = System.Drawing.Color.Empty;
            this.tabPage2.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabPage2.SelectTextColor = System.Drawing.Color.FromArgb(((int)(((byte)(4)))), ((int)(((byte)(99)))), ((int)(((byte)(189)))));
            this.tabPage2.Size = new System.Drawing.Size(613, 49);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Title = "批量录入";
            this.tabPage2.ToolTip = "Page";
            //
            // txtStartSN
            // 
            this.txtStartSN.AllowChars = "";
            this.txtStartSN.AllowSpace = false;
            this.txtStartSN.AutoCaptionWidth = true;
            this.txtStartSN.AutoTitleWidth = "True";
            this.txtStartSN.BackText = null;
            this.txtStartSN.Caption = "开始序列号：";
            this.txtStartSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtStartSN.ColSpan = 1;
            this.txtStartSN.DenyChars = "";
            this.txtStartSN.EnableControl = "True";
            this.txtStartSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtStartSN.InincludedSQL = "";
            this.txtStartSN.Location = new System.Drawing.Point(10, 14);
            this.txtStartSN.MaxReadLength = 3;
            this.txtStartSN.Name = "txtStartSN";
            this.txtStartSN.PasswordChar = "\0";
            this.txtStartSN.QueryValue = "";
            this.txtStartSN.Size = new System.Drawing.Size(230, 21);
            this.txtStartSN.SupportSwipe = false;
            this.txtStartSN.TabIndex = 3;
            this.txtStartSN.TextAlign = "left";
            this.txtStartSN.TextDataType = "text";
            this.txtStartSN.TextImeMode = "NoControl";
            this.txtStartSN.TextMaxLen = "200";
            this.txtStartSN.TimeInterval = 300;
            this.txtStartSN.Validation = false;
            //
            // txtEndSN
            // 
            this.txtEndSN.AllowChars = "";
            this.txtEndSN.AllowSpace = false;
            this.txtEndSN.AutoCaptionWidth = true;
            this.txtEndSN.AutoTitleWidth = "True";
            this.txtEndSN.BackText = null;
            this.txtEndSN.Caption = "结束序列号：";
            this.txtEndSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtEndSN.ColSpan = 1;
            this.txtEndSN.DenyChars = "";
            this.txtEndSN.EnableControl = "True";
            this.txtEndSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtEndSN.InincludedSQL = "";
            this.txtEndSN.Location = new System.Drawing.Point(260, 14);
            this.txtEndSN.MaxReadLength = 3;
            this.txtEndSN.Name = "txtEndSN";
            this.txtEndSN.PasswordChar = "\0";
            this.txtEndSN.QueryValue = "";
            this.txtEndSN.Size = new System.Drawing.Size(230, 21);
            this.txtEndSN.SupportSwipe = false;
            this.txtEndSN.TabIndex = 4;
            this.txtEndSN.TextAlign = "left";
            this.txtEndSN.TextDataType = "text";
            this.txtEndSN.TextImeMode = "NoControl";
            this.txtEndSN.TextMaxLen = "200";
            this.txtEndSN.TimeInterval = 300;
            this.txtEndSN.Validation = false;
            this.txtEndSN.TextKeyDown += new CustomEventHandler(this.txtEndSN_TextKeyDown);
            //
            // tabPage3
            // 
            this.tabPage3.Controls.Add(this.txtCheckSN);
            this.tabPage3.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabPage3.ImageList")));
            this.tabPage3.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabPage3.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabPage3.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabPage3.ISDeskPage = false;
            this.tabPage3.Location = new System.Drawing.Point(0, 35);
            this.tabPage3.MOUSEMove = false;
            this.tabPage3.Name = "tabPage3";
            this.tabPage3.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage3.SelectBackColor = System.Drawing.Color.Empty;
            this.tabPage3.Selected = false;
            this.tabPage3.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabPage3.SelectTextColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.tabPage3.Size = new System.Drawing.Size(613, 49);
            this.tabPage3.TabIndex = 2;
            this.tabPage3.Title = "序列号校验";
            this.tabPage3.ToolTip = "Page";
            //
            // txtCheckSN
            // 
            this.txtCheckSN.AllowChars = "";
            this.txtCheckSN.AllowSpace = false;
            this.txtCheckSN.AutoCaptionWidth = true;
            this.txtCheckSN.AutoTitleWidth = "True";
            this.txtCheckSN.BackText = null;
            this.txtCheckSN.Caption = "校验序列号：";
            this.txtCheckSN.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtCheckSN.ColSpan = 1;
            this.txtCheckSN.DenyChars = "";
            this.txtCheckSN.EnableControl = "True";
            this.txtCheckSN.Font = new System.Drawing.Font("宋体", 9F);
            this.txtCheckSN.InincludedSQL = "";
            this.txtCheckSN.Location = new System.Drawing.Point(10, 14);
            this.txtCheckSN.MaxReadLength = 3;
            this.txtCheckSN.Name = "txtCheckSN";
            this.txtCheckSN.PasswordChar = "\0";
            this.txtCheckSN.QueryValue = "";
            this.txtCheckSN.Size = new System.Drawing.Size(480, 21);
            this.txtCheckSN.SupportSwipe = false;
            this.txtCheckSN.TabIndex = 5;
            this.txtCheckSN.TextAlign = "left";
            this.txtCheckSN.TextDataType = "text";
            this.txtCheckSN.TextImeMode = "NoControl";
            this.txtCheckSN.TextMaxLen = "200";
            this.txtCheckSN.TimeInterval = 300;
            this.txtCheckSN.Validation = false;
            this.txtCheckSN.TextKeyDown += new CustomEventHandler(this.txtCheckSN_TextKeyDown);
            //
            // dgvSN
            // 
            this.dgvSN.AllowUserToAddRows = false;
            this.dgvSN.AllowUserToOrderColumns = true;
            this.dgvSN.AllowUserToResizeRows = false;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.WhiteSmoke;
            this.dgvSN.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle2;
            this.dgvSN.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvSN.BackgroundColor = System.Drawing.Color.White;
            this.dgvSN.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dgvSN.ColumnHeaderBackgroudImage =
                ((System.Drawing.Image)(resources.GetObject("dgvSN.ColumnHeaderBackgroudImage")));
            this.dgvSN.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(176)))), ((int)(((byte)(243)))));
            this.dgvSN.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(148)))), ((int)(((byte)(183)))), ((int)(((byte)(241)))));
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(134)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvSN.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgvSN.ColumnHeadersHeight = 24;
            this.dgvSN.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dgvSN.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
                                                                                          this.fchrID,
                                                                                          this.fchrReceiptID,
                                                                                          this.fchrReceiptDetailID,
                                                                                          this.fchrSN,
                                                                                          this.fbitCheck,
                                                                                          this.fchrDelete,
                                                                                          this.fchrErrorInfo});
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(134)));
            dataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvSN.DefaultCellStyle = dataGridViewCellStyle4;
            this.dgvSN.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dgvSN.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(210)))), ((int)(((byte)(224)))), ((int)(((byte)(235)))));
            this.dgvSN.IsShowRowHead = true;
            this.dgvSN.Location = new System.Drawing.Point(3, 99);
            this.dgvSN.MultiSelect = false;
            this.dgvSN.Name = "dgvSN";
            this.dgvSN.RowCellHighLightBackgroundImage =
                ((System.Drawing.Image)(resources.GetObject("dgvSN.RowCellHighLightBackgroundImage")));
            this.dgvSN.RowHeaderBackgroundImage = ((System.Drawing.Image)(resources.GetObject("dgvSN.RowHeaderBackgroundImage")));
            this.dgvSN.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.dgvSN.RowHeaderForeColor = System.Drawing.Color.White;
            this.dgvSN.RowHeaderHighLightBackgroundImage =
                ((System.Drawing.Image)(resources.GetObject("dgvSN.RowHeaderHighLightBackgroundImage")));
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(134)));
            dataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvSN.RowHeadersDefaultCellStyle = dataGridViewCellStyle5;
            this.dgvSN.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgvSN.RowTemplate.Height = 23;
            this.dgvSN.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.dgvSN.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvSN.Size = new System.Drawing.Size(610, 253);
            this.dgvSN.TabIndex = 3;
            this.dgvSN.RowPostPaint += new System.Windows.Forms.DataGridViewRowPostPaintEventHandler(this.dgvSN_RowPostPaint);
            this.dgvSN.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvSN_CellClick);
            this.dgvSN.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgvSN_KeyDown);
            this.dgvSN.CellEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvSN_CellEnter);
            //
            // fchrID
            // 
            this.fchrID.DataPropertyName = "fchrID";
            this.fchrID.HeaderText = "fchrID";
            this.fchrID.Name = "fchrID";
            this.fchrID.ReadOnly = true;
            this.fchrID.Visible = false;
            //
            // fchrReceiptID
            // 
            this.fchrReceiptID.DataPropertyName = "fchrReceiptID";
            this.fchrReceiptID.HeaderText = "fchrReceiptID";
            this.fchrReceiptID.Name = "fchrReceiptID";
            this.fchrReceiptID.ReadOnly = true;
            this.fchrReceiptID.Visible = false;
            //
            // fchrReceiptDetailID
            // 
            this.fchrReceiptDetailID.DataPropertyName = "fchrReceiptDetailID";
            this.fchrReceiptDetailID.HeaderText = "fchrReceiptDetailID";
            this.fchrReceiptDetailID.Name = "fchrReceiptDetailID";
            this.fchrReceiptDetailID.ReadOnly = true;
            this.fchrReceiptDetailID.Visible = false;
            //
            // fchrSN
            // 
            this.fchrSN.DataPropertyName = "fchrSN";
            this.fchrSN.HeaderText = "序列号";
            this.fchrSN.Name = "fchrSN";
            this.fchrSN.ReadOnly = true;
            this.fchrSN.Width = 200;
            //
            // fbitCheck
            // 
            this.fbitCheck.DataPropertyName = "fbitCheck";
            this.fbitCheck.HeaderText = "校验结果";
            this.fbitCheck.Name = "fbitCheck";
            this.fbitCheck.ReadOnly = true;
            //
            // fchrDelete
            // 
            this.fchrDelete.DataPropertyName = "fchrDelete";
            this.fchrDelete.HeaderText = "删除";
            this.fchrDelete.Image = ((System.Drawing.Image)(resources.GetObject("fchrDelete.Image")));
            this.fchrDelete.Name = "fchrDelete";
            this.fchrDelete.ReadOnly = true;
            this.fchrDelete.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            //
            // fchrErrorInfo
            // 
            this.fchrErrorInfo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.fchrErrorInfo.DataPropertyName = "fchrErrorInfo";
            this.fchrErrorInfo.HeaderText = "保存失败原因";
            this.fchrErrorInfo.Name = "fchrErrorInfo";
            this.fchrErrorInfo.ReadOnly = true;
            //
            // panel1
            // 
            this.panel1.Controls.Add(this.btnFinish);
            this.panel1.Controls.Add(this.btnQuit);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 454);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(619, 63);
            this.panel1.TabIndex = 10;
            this.panel1.Click += new System.EventHandler(this.btnFinish_Click);
            //
            // btnFinish
            // 
            this.btnFinish.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFinish.AutoSizeWithBackgroudImage = false;
            this.btnFinish.BackColor = System.Drawing.Color.Transparent;
            this.btnFinish.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnFinish.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnFinish.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.BorderSize = 1F;
            this.btnFinish.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnFinish.DisabledBackgroundImage = null;
            this.btnFinish.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnFinish.GroupName = "";
            this.btnFinish.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnFinish.HightLightBackgroundImage = null;
            this.btnFinish.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnFinish.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.Image = ((System.Drawing.Image)(resources.GetObject("btnFinish.Image")));
            this.btnFinish.IsHightLight = false;
            this.btnFinish.IsLinearGradientBack = false;
            this.btnFinish.IsRoundCorner = false;
            this.btnFinish.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnFinish.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnFinish.LinearGradientScale = 1F;
            this.btnFinish.Location = new System.Drawing.Point(429, 14);
            this.btnFinish.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnFinish.MouseDownBackgroundImage =
                global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnFinish.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnFinish.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnFinish.MouseEnterBackgroundImage = null;
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.Size = new System.Drawing.Size(82, 37);
            this.btnFinish.TabIndex = 11;
            this.btnFinish.Text = "确定(&O)";
            this.btnFinish.TextImagePadding = 0;
            this.btnFinish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnFinish.TextWrap = true;
            this.btnFinish.Title = "";
            this.btnFinish.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnFinish.ToolTips = "";
            this.btnFinish.VKCode = 0;
            this.btnFinish.Click += new System.EventHandler(this.btnFinish_Click);
            //
            // btnQuit
            // 
            this.btnQuit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnQuit.AutoSizeWithBackgroudImage = false;
            this.btnQuit.BackColor = System.Drawing.Color.Transparent;
            this.btnQuit.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
            this.btnQuit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnQuit.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.BorderSize = 1F;
            this.btnQuit.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnQuit.DisabledBackgroundImage = null;
            this.btnQuit.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnQuit.GroupName = "";
            this.btnQuit.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnQuit.HightLightBackgroundImage = null;
            this.btnQuit.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuit.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.Image = ((System.Drawing.Image)(resources.GetObject("btnQuit.Image")));
            this.btnQuit.IsHightLight = false;
            this.btnQuit.IsLinearGradientBack = false;
            this.btnQuit.IsRoundCorner = false;
            this.btnQuit.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnQuit.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnQuit.LinearGradientScale = 1F;
            this.btnQuit.Location = new System.Drawing.Point(524, 14);
            this.btnQuit.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnQuit.MouseDownBackgroundImage =
                global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
            this.btnQuit.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuit.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnQuit.MouseEnterBackgroundImage = null;
            this.btnQuit.Name = "btnQuit";
            this.btnQuit.Size = new System.Drawing.Size(82, 37);
            this.btnQuit.TabIndex = 11;
            this.btnQuit.Text = "退出(&Q)";
            this.btnQuit.TextImagePadding = 0;
            this.btnQuit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnQuit.TextWrap = true;
            this.btnQuit.Title = "";
            this.btnQuit.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuit.ToolTips = "";
            this.btnQuit.VKCode = 0;
            this.btnQuit.Click += new System.EventHandler(this.btnQuit_Click);
            //
            // frmSerialNo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(619, 517);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.groupBox4);
            this.DoubleBuffered = true;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSerialNo";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "序列号录入";
            this.Load += new System.EventHandler(this.frmSerialNo_Load);
            this.Shown += new System.EventHandler(this.frmSerialNo_Shown);
            this.groupBox4.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.tabInPut.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.tabPage3.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvSN)).EndInit();
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Raised after a successful commit by the finish, previous and next buttons; the previous
        /// button may raise it twice.
        /// </summary>
        public event EventHandler FinishClicked
        {
            add { eventFinishClicked += value; }
            remove { eventFinishClicked -= value; }
        }
        private EventHandler eventFinishClicked;

        /// <summary>
        /// Raised by the clear button after DoClear, whether or not the user confirmed the clear.
        /// </summary>
        public event EventHandler ClearClicked
        {
            add { eventClearClicked += value; }
            remove { eventClearClicked -= value; }
        }
        private EventHandler eventClearClicked;

        /// <summary>
        /// Raised before the dialog closes with DialogResult.Cancel; nothing is committed on this
        /// path.
        /// </summary>
        public event EventHandler QuitClicked
        {
            add { eventQuitClicked += value; }
            remove { eventQuitClicked -= value; }
        }
        private EventHandler eventQuitClicked;

        /// <summary>
        /// 是否隐藏信息区域及按钮区域
        /// </summary>
        public bool NotDisplayButton
        {
            get { return blnNotDisplayButton; }
            set { blnNotDisplayButton = value; }
        }

        public Color DisplayBackColor
        {
            get
            {
                return base.BackColor;
            }
            set
            {
            }
        }
        #endregion

        #region Veriable.Private

        /// <summary>
        /// Mode of the text inputs. Tab selection, grid clicks and InputSN change it, and it
        /// decides which checks CheckSerialNo applies.
        /// </summary>
        private OperateType CurrentOperateType = OperateType.SingleInput;//当前操作类型
        /// <summary>
        /// Bit mask, tested with &amp;, of the actions the caller allows: which input boxes are
        /// enabled, and whether deleting, modifying and check toggling work in the grid.
        /// </summary>
        private OperateType EnableOperateType = OperateType.All;//允许的操作类型
        private string ItemID = "";//当前操作明细中的商品ID
        private string strPKID = "";

        /// <summary>
        /// Signature of ReCalcItemPriceHandler; the argument is the detail row index.
        /// </summary>
        public delegate void ReCalcItemPrice(int RowIndex);

        #endregion

        #region Method.init
        /// <summary>
        /// ApplyUIText runs right after InitializeComponent so that resource captions replace the
        /// designer captions. If the grid's DataSource is neither a DataSet nor a DataTable, the
        /// as-cast yields null and reading .DataSet throws a NullReferenceException.
        /// </summary>
        public frmSerialNo(Control ctlGrid, string strDetailPrimaryKey, bool blnCanQuantityChangeable, OperateType otEnableOperateType)
        {
            this.InitializeComponent();
            this.ApplyUIText();

            this.BackColor = Style.Instance.MainFormColor;

            this.ctlGrid = ctlGrid;
            this.blnCanQuantityChangeable = blnCanQuantityChangeable;
            this.EnableOperateType = otEnableOperateType;
            // Late-bound call: it works with any control that has a public DataSource property,
            // and it throws if the control has none.
            object source = ctlGrid.GetType().InvokeMember("DataSource", System.Reflection.BindingFlags.GetProperty, null, ctlGrid, null);
            if (source is DataSet)
            {
                this.dsDataSource = source as DataSet;
            }
            else
            {
                this.dsDataSource = (source as DataTable).DataSet;
            }
            // Start row index as the grid reports it. Init treats -1 as no row selected.
            this.intCurrentRowIndex = Tools.GetIntColumnValue(ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.GetProperty, null, ctlGrid, null));
            this.strDetailPrimaryKey = strDetailPrimaryKey;
            // Turns off the input method editor in all four serial boxes, so key input goes
            // straight into the text.
            this.txtSN.TextBox.ImeMode = System.Windows.Forms.ImeMode.Disable;
            this.txtCheckSN.TextBox.ImeMode = System.Windows.Forms.ImeMode.Disable;
            this.txtStartSN.TextBox.ImeMode = System.Windows.Forms.ImeMode.Disable;
            this.txtEndSN.TextBox.ImeMode = System.Windows.Forms.ImeMode.Disable;
            // Enables the boxes from the allowed mask alone for now; SetInfo disables them all
            // later if the item does not use serial numbers.
            this.SetControlStatus(this.EnableOperateType, true);
        }
        #endregion

        #region Method.public

        /// <summary>
        /// Commits the working table. It returns false, and changes nothing, when a pending range
        /// is invalid or the serial count breaks the quantity rule. On success it copies the
        /// working rows into dtSerialNo, accepts the working changes and updates the price fields
        /// of the detail row.
        /// </summary>
        public bool CheckInputSerialNos()
        {
            bool blnReturn = true;
            // Runs only when the batch tab is active and the end box has text. BatchInputSN(true)
            // validates the range and, on success, just empties both boxes; it adds no rows.
            if (this.CurrentOperateType == OperateType.BatchInput && this.txtEndSN.Enabled && !String.IsNullOrEmpty(this.txtEndSN.ControlValue))
            {
                blnReturn = this.BatchInputSN(true);
            }
            if (!blnReturn)
            {
                return false;
            }

            // Fixed quantity: the serial count must not exceed the absolute value of flotquantity.
            // For example, a quantity of -3 allows up to 3 serials, and a fourth makes the commit
            // fail with a warning.
            if (!this.blnCanQuantityChangeable)
            {
                if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null
                    && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted
                    && Tools.GetDataTableRowCount(this.dtInputedSN) > Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"])))
                {
                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0276, Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]))));
                    return false;
                }
            }
            else
            {
                // Changeable quantity: the quantity becomes the serial count. Five serials give
                // flotquantity = 5, whatever the sign or value it had before.
                Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"] = Tools.GetDataTableRowCount(this.dtInputedSN);
            }
            //保存序列号
            foreach (DataRow dr in this.dtInputedSN.Rows)
            {
                // A new serial needs a detail id to link to. If the detail row's key is still
                // DBNull, a new GUID is written into the detail row first, so every serial added
                // in this pass shares that id.
                if (dr.RowState == DataRowState.Added)
                {
                    string strTemp = string.Empty;
                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey] == DBNull.Value)
                    {
                        strTemp = System.Guid.NewGuid().ToString("D");
                        Tools.GetIndexRow(dtDetail, intCurrentRowIndex)[this.strDetailPrimaryKey] = strTemp;
                    }
                    else
                    {
                        strTemp = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]);
                    }
                    DataRow drSN = this.dtSerialNo.NewRow();
                    drSN["fchrID"] = dr["fchrID"];
                    drSN["fchrReceiptID"] = dr["fchrReceiptID"];
                    drSN["fchrReceiptDetailID"] = strTemp;
                    drSN["fchrSN"] = dr["fchrSN"];
                    this.dtSerialNo.Rows.Add(drSN);
                }
                else if (dr.RowState == DataRowState.Modified)
                {
                    // Modified working rows are matched to the shared table by fchrID. Only the
                    // serial text and fchrReceiptID, which carries the check mark, are copied.
                    DataRow[] drTemp = this.dtSerialNo.Select(string.Format("fchrID='{0}'", dr["fchrID"]));
                    if (drTemp.Length > 0)
                    {
                        drTemp[0]["fchrSN"] = dr["fchrSN"];
                        drTemp[0]["fchrReceiptID"] = dr["fchrReceiptID"];
                    }
                }
                else if (dr.RowState == DataRowState.Deleted)
                {
                    // A deleted row's current values cannot be read, so its id comes from
                    // DataRowVersion.Original.
                    DataRow[] drTemp = this.dtSerialNo.Select(string.Format("fchrID='{0}'", dr["fchrID", DataRowVersion.Original]));
                    if (drTemp.Length > 0)
                    {
                        drTemp[0].Delete();
                    }
                }
            }
            // Resets every working row to Unchanged and removes deleted ones. Without this, a
            // second commit in the same session would add the same serials to dtSerialNo again.
            this.dtInputedSN.AcceptChanges();
            // The fetched quote price is written back only for retail voucher detail rows that
            // have a fchrPromotionID column with an empty value.
            if (this.strDetailPrimaryKey == "fchrRetailVouchDetailID" && this.dtDetail.Columns.Contains("fchrPromotionID")
                && string.IsNullOrEmpty(Tools.GetStringColumnValue(Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["fchrPromotionID"])))
            {
                Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["flotQuotePrice"] = this.QuotePrice;
            }
            if (this.bIsGiftToken)
            {
                if (this.strDetailPrimaryKey != "fchrRetailVouchDetailID" && this.strDetailPrimaryKey != "fchrRetailReportDetailID")
                {
                    // Detail tables keyed by the two listed columns are left to
                    // ReCalcItemPriceHandler. Any other table gets flotMoney = quote price ×
                    // quantity, for example 12.5 × 4 = 50.
                    Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["flotMoney"] =
                    Tools.GetDblColumnValue(Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["flotQuotePrice"])
                    * Tools.GetDblColumnValue(Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["flotQuantity"]);
                }
                if (ReCalcItemPriceHandler != null)
                {
                    ReCalcItemPriceHandler(this.intCurrentRowIndex);
                }
            }
            return true;
        }

        /// <summary>
        /// 清除已录入的序列号
        /// </summary>
        public void DoClear()
        {
            // Choosing No at the confirmation leaves everything as it was.
            if (DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0277))
            {
                return;
            }
            // Walks backwards because deleting an Added row removes it from Rows and shifts the
            // later indexes. Rows already marked Deleted are skipped.
            for (int i = this.dtInputedSN.Rows.Count - 1; i >= 0; i--)
            {
                if (dtInputedSN.Rows[i].RowState != DataRowState.Deleted)
                {
                    this.dtInputedSN.Rows[i].Delete();
                }
            }
            // Leaves modify mode, because the row being edited has just been deleted.
            if (this.CurrentOperateType == OperateType.ModifyInput)
            {
                this.CurrentOperateType = OperateType.SingleInput;
            }
            this.SetInfo();
        }

        /// <summary>
        /// Index of the row in the grid, not in dtInputedSN. Deleted rows stay in the table but are
        /// not shown, so the two indexes can differ. Returns -1 when no row has that id.
        /// </summary>
        public int GetDisplayRowIndex(string fchrID)
        {
            foreach (DataGridViewRow dr in this.dgvSN.Rows)
            {
                if (Tools.GetStringColumnValue(dr.Cells["fchrID"].Value) == fchrID)
                {
                    return dr.Index;
                }
            }
            return -1;
        }
        #endregion

        #region Method.private
        /// <summary>
        /// Rebuilds the working table each time, so switching to another detail row drops entries
        /// that were not committed. On the early warning returns the empty table stays bound and
        /// the detail fields are not read.
        /// </summary>
        private void Init()
        {
            this.dtInputedSN = CreateDataSource();
            this.dgvSN.DataSource = this.dtInputedSN;
            if (this.dsDataSource == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0144);
                return;
            }
            this.dtDetail = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            if (this.dtDetail == null || this.dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0144);
                return;
            }
            if (this.intCurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0145);
                return;
            }

            // The bill date comes from the DataSet's "BillDate" extended property if the caller
            // set it, otherwise from Tools.CreateBillDate; it is used only for the price lookup.
            DateTime dtBillDate = new DateTime();
            if (dsDataSource.ExtendedProperties.Contains("BillDate"))
            {
                dtBillDate = (DateTime)dsDataSource.ExtendedProperties["BillDate"];
            }
            else
            {
                dtBillDate = Tools.CreateBillDate();
            }

            this.ItemID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["fchrItemID"]);
            this.strPKID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]);
            // The date is sent as text in the form yyyy-MM-dd HH:mm:ss.
            this.QuotePrice = this.GetItemQuotePrice(this.ItemID, dtBillDate.ToString("yyyy-MM-dd HH:mm:ss"));
            
            this.dtSerialNo = this.dsDataSource.Tables[ApplicationConstraints.SerialNoTableName];
            if (this.dtSerialNo == null)
            {
                // First use for this DataSet: creates the shared serial table with the working
                // columns except fbitCheck and adds it to the DataSet, so later commits and
                // reloads find it by name.
                this.dtSerialNo = new DataTable(ApplicationConstraints.SerialNoTableName);
                this.dtSerialNo.Columns.Add(new DataColumn("fchrID", typeof(Guid)));
                this.dtSerialNo.Columns.Add(new DataColumn("fchrReceiptID", typeof(Guid)));
                this.dtSerialNo.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(Guid)));
                this.dtSerialNo.Columns.Add(new DataColumn("fchrSN", typeof(string)));
                this.dtSerialNo.Columns.Add(new DataColumn("fchrErrorInfo", typeof(string)));
                this.dsDataSource.Tables.Add(this.dtSerialNo);
            }
            else if (Tools.GetDataTableRowCount(dtSerialNo) > 0)
            {
                if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null
                    && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                {
                    // Picks the stored serials of the current detail row, sorted by serial text,
                    // and copies them into the working table.
                    DataRow[] drSNList = this.dtSerialNo.Select(string.Format("fchrReceiptDetailID='{0}'", Tools.GetIndexRow(dtDetail, intCurrentRowIndex)[strDetailPrimaryKey]), "fchrSN ASC");
                    if (this.dtInputedSN != null)
                    {
                        this.dtInputedSN.Rows.Clear();
                    }
                    foreach (DataRow dr in drSNList)
                    {
                        this.InsertSerialNoToResultTable(dr);
                    }
                    // Loaded rows become Unchanged, so a commit does not add them to dtSerialNo
                    // again.
                    this.dtInputedSN.AcceptChanges();
                }
                this.dgvSN.Columns["fchrID"].Visible = false;
            }
            this.txtSN.ControlValue = string.Empty;
            this.txtCheckSN.ControlValue = string.Empty;
            this.txtStartSN.ControlValue = string.Empty;
            this.txtEndSN.ControlValue = string.Empty;

            // The gift-token flag is read only when the detail table has the fbitIsGiftToken
            // column.
            if (dtDetail.Columns.Contains("fbitIsGiftToken"))
            {
                bIsGiftToken = Tools.GetBoolColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["fbitIsGiftToken"]);
            }
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL string literal; for
        /// example A'B becomes A''B. A null value is returned as null.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            if (value == null)
            {
                return value;
            }
            return value.Replace("'", "''");
        }

        /// <summary>
        /// Asks the database function f_GetCurrentPrice for the item's price at the given date and
        /// converts the scalar with Tools.GetDblColumnValue.
        /// </summary>
        private double GetItemQuotePrice(string strItemID, string strReceiptDate)
        {
            double result = 0.0;

            string strCmd = string.Format(@"SELECT dbo.f_GetCurrentPrice(fchrItemID,flotQuotePrice,'{1}') FROM  Item WITH(NOLOCK) WHERE fchrItemID = '{0}';", EscapeSqlValue(strItemID), EscapeSqlValue(strReceiptDate));
            result = Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString,CommandType.Text, strCmd));
            return result;
        }

        /// <summary>
        /// An empty promotion id returns false without querying the database; otherwise it returns
        /// the promotion's fbitIsDynamic flag.
        /// </summary>
        private bool IsDynamicPromotion(string strPromotionID)
        {
            if (string.IsNullOrEmpty(strPromotionID))
            {
                return false;
            } 
            string strFilter = string.Empty;
            strFilter = @"SELECT fbitIsDynamic FROM promotion WITH(NOLOCK) WHERE fchrPromotionID='" + EscapeSqlValue(strPromotionID) + "'";
            return Tools.GetBoolColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strFilter));
        }

        /// <summary>
        /// Checks run in a fixed order, and each failure shows a warning and returns false: empty
        /// text, wrong length (with a length of 10, "12345" fails), quantity cap, then duplicates.
        /// The cap applies only to single entry with a fixed quantity: with a quantity of 2 and two
        /// serials entered, a third is refused.
        /// </summary>
        private bool CheckSerialNo(string strSerialNo)
        {
            if (string.IsNullOrEmpty(strSerialNo))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0278);
                return false;
            }
            if (intSNLenth > 0)
            {
                if (strSerialNo.Length != intSNLenth)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0279);
                    return false;
                }
            }
            //单个录入时，已录入数量达到商品数量，就不能再继续增加序列号了
            if (this.CurrentOperateType == OperateType.SingleInput && !this.blnCanQuantityChangeable && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null
                && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted
                    && Tools.GetDataTableRowCount(this.dtInputedSN) >= Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"])))
            {
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0276, Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]))));
                return false;
            }
            //判断是否重复，只针对单个录入和单个修改时
            if (this.CurrentOperateType == OperateType.SingleInput ||
                this.CurrentOperateType == OperateType.ModifyInput)
            {
                for (int i = 0; i < Tools.GetDataTableRowCount(this.dtInputedSN); i++)
                {
                    if (strSerialNo == Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtInputedSN, i)["fchrSN"]))
                    {
                        // The warning reports the duplicate's 1-based position as shown in the
                        // grid.
                        RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0280, this.GetDisplayRowIndex(Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtInputedSN, i)["fchrID"])) + 1));
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Index into dtInputedSN.Rows of the live row with this id; deleted rows are skipped and
        /// -1 means not found. Callers use the result directly as an index into Rows.
        /// </summary>
        private int GetDataSourceRowIndex(string fchrID)
        {
            for (int i = 0; i < this.dtInputedSN.Rows.Count; i++)
            {
                if(this.dtInputedSN.Rows[i].RowState != DataRowState.Deleted
                    && Tools.GetStringColumnValue(this.dtInputedSN.Rows[i]["fchrID"]) == fchrID)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Shows the number of serials entered against the absolute detail quantity. When the
        /// working table is missing, the entered count is 0.
        /// </summary>
        private void SetInfo()
        {
            if (this.dtInputedSN == null 
                || this.dtInputedSN.Rows == null)
            {
                this.SetInfo(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex), 0, Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"])));
                return;
            }
            this.SetInfo(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex), Tools.GetDataTableRowCount(this.dtInputedSN), Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"])));
        }

        private void SetInfo(DataRow dr, double dblInputed, double dblCanInput)
        {
            // A non-null result means the item uses serial numbers, and it also refreshes the
            // required length. A null result disables all inputs through the next overload.
            object objIntSNLenth = this.GetItemSNInfo(dr);
            if (objIntSNLenth != null)
            {
                this.intSNLenth = Tools.GetIntColumnValue(objIntSNLenth);
                this.SetInfo(true, dr, dblInputed, dblCanInput);
            }
            else
            {
                this.SetInfo(false, dr, dblInputed, dblCanInput);
            }
        }

        /// <summary>
        /// Enables the boxes from the allowed mask and the item flag, then fills the three info
        /// labels. For items without serial numbers the allowed count is shown as 0.
        /// </summary>
        private void SetInfo(bool bitCanInput, DataRow dr, double dblInputed, double dblCanInput)
        {
            this.SetControlStatus(this.EnableOperateType, bitCanInput);
            if (bitCanInput)
            {
                this.lblInfo.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0281, this.intCurrentRowIndex + 1, Tools.GetDataTableRowCount(this.dtDetail));
                this.lblInfo2.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0282, HandleEventHelper.GetItemInfo(dr));
                this.lblInfo3.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0283, Tools.GetIntColumnValue(dblInputed), Tools.GetIntColumnValue(dblCanInput));
            }
            else
            {
                this.lblInfo.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0281, this.intCurrentRowIndex + 1, Tools.GetDataTableRowCount(this.dtDetail));
                this.lblInfo2.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0282, HandleEventHelper.GetItemInfo(dr));
                this.lblInfo3.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0283, Tools.GetIntColumnValue(dblInputed), 0);
            }
        }

        private object GetItemSNInfo(DataRow dr)
        {
            // Returns null when the item does not exist or does not have fbitSerialNo = 1. Callers
            // use null to mean that no serials can be entered.
            string strCmd = string.Format("SELECT fintSerialNoLen FROM Item WHERE fchrItemID='{0}' AND fbitSerialNo=1",
                EscapeSqlValue(Convert.ToString(dr["fchrItemID"])));
            return SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text ,strCmd);
        }

        /// <summary>
        /// Copies a stored serial row into the working table. fbitCheck is derived rather than
        /// stored: it is set when fchrID equals fchrReceiptID, which is the marker the check step
        /// writes. This is how a check survives a commit and a reload.
        /// </summary>
        private void InsertSerialNoToResultTable(DataRow dr)
        {
            DataRow drNew = this.dtInputedSN.NewRow();
            drNew["fchrID"] = dr["fchrID"];
            drNew["fchrReceiptID"] = dr["fchrReceiptID"];
            drNew["fchrReceiptDetailID"] = dr["fchrReceiptDetailID"];
            drNew["fchrSN"] = dr["fchrSN"];
            if (dtSerialNo.Columns.Contains("fchrErrorInfo"))
            {
                drNew["fchrErrorInfo"] = dr["fchrErrorInfo"];
            }
            if (Tools.GetStringColumnValue(dr["fchrID"]) == Tools.GetStringColumnValue(dr["fchrReceiptID"]))
            {
                drNew["fbitCheck"] = 1;
            }
            else
            {
                drNew["fbitCheck"] = 0;
            }
            this.dtInputedSN.Rows.Add(drNew);
        }

        /// <summary>
        /// Layout of the working table. It matches the shared serial table plus the bool column
        /// fbitCheck, and the 0 and 1 values assigned elsewhere are converted to bool by the
        /// column.
        /// </summary>
        private DataTable CreateDataSource()
        {
            DataTable dtTemp = new DataTable();

            DataColumn dcID = new DataColumn("fchrID", typeof(Guid));
            DataColumn dcReceiptID = new DataColumn("fchrReceiptID", typeof(Guid));
            DataColumn dcReceiptDetailID = new DataColumn("fchrReceiptDetailID", typeof(Guid));
            DataColumn dcSN = new DataColumn("fchrSN", typeof(string));
            DataColumn dcCheck = new DataColumn("fbitCheck", typeof(bool));
            DataColumn dcErrorInfo = new DataColumn("fchrErrorInfo", typeof(string));

            dtTemp.Columns.Add(dcID);
            dtTemp.Columns.Add(dcReceiptID);
            dtTemp.Columns.Add(dcReceiptDetailID);
            dtTemp.Columns.Add(dcSN);
            dtTemp.Columns.Add(dcCheck);
            dtTemp.Columns.Add(dcErrorInfo);
            return dtTemp;
        }

        /// <summary>
        /// 设置控件系统的显示状态
        /// </summary>
        /// <param name="customOperateType"></param>
        private void SetControlStatus(OperateType customOperateType, bool blnCanInputSerialNo)
        {
            // The single box serves both single entry and modify mode, so either bit enables it.
            if ((customOperateType & OperateType.SingleInput) != OperateType.SingleInput && (customOperateType & OperateType.ModifyInput) != OperateType.ModifyInput)
            {
                this.txtSN.Enabled = false;
            } else {
                this.txtSN.Enabled = true;
            }
            if ((customOperateType & OperateType.CheckInput) != OperateType.CheckInput)
            {
                this.txtCheckSN.Enabled = false;
            }
            else
            {
                this.txtCheckSN.Enabled = true;
            }
            if ((customOperateType & OperateType.BatchInput) != OperateType.BatchInput)
            {
                this.txtStartSN.Enabled = false;
                this.txtEndSN.Enabled = false;
            }
            else
            {
                this.txtStartSN.Enabled = true;
                this.txtEndSN.Enabled = true;
            }
            if (!blnCanInputSerialNo)
            {
                this.txtSN.Enabled = false;
                this.txtCheckSN.Enabled = false;
                this.txtStartSN.Enabled = false;
                this.txtEndSN.Enabled = false;
            }
        }

        private bool InputSN()
        {
            try
            {
                // Re-entering the same serial in modify mode is a no-op: the box is emptied and
                // the mode stays ModifyInput.
                if (this.CurrentOperateType == OperateType.ModifyInput && this.dgvSN.CurrentRow != null && dgvSN.CurrentRow.Cells["fchrSN"].Value.ToString() == this.txtSN.ControlValue)
                {
                    this.txtSN.ControlValue = string.Empty;
                    return true;
                }

                if (CheckSerialNo(this.txtSN.ControlValue))
                {
                    if (this.CurrentOperateType == OperateType.ModifyInput)
                    {
                        // The edited row is found by its fchrID, because the grid index and the
                        // table index differ once rows have been deleted.
                        this.dtInputedSN.Rows[this.GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrSN"] = this.txtSN.ControlValue;
                        if (dtSerialNo.Columns.Contains("fchrErrorInfo"))
                        {
                            this.dtInputedSN.Rows[this.GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = string.Empty;
                            if (this.GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value)) <= this.dtSerialNo.Rows.Count)
                            {
                                // Also updates the matching row of the shared serial table at once
                                // and clears its error text, so a serial that was already stored
                                // changes without waiting for a commit.
                                for (int i = 0; i < this.dtSerialNo.Rows.Count; i++)
                                {
                                    if (this.dtSerialNo.Rows[i].RowState != DataRowState.Deleted
                                        && Tools.GetStringColumnValue(this.dtSerialNo.Rows[i]["fchrID"]) == Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))
                                    {
                                        this.dtSerialNo.Rows[i]["fchrSN"] = this.txtSN.ControlValue;
                                        this.dtSerialNo.Rows[i]["fchrErrorInfo"] = string.Empty;
                                    }
                                }
                            }
                        }
                        // One edit ends modify mode; the next Enter adds a new serial.
                        this.CurrentOperateType = OperateType.SingleInput;
                    }
                    else
                    {
                        DataRow drNew = this.dtInputedSN.NewRow();
                        // A new row gets a fresh id and no receipt id, so it starts unchecked
                        // until the check step fills fchrReceiptID.
                        drNew["fchrID"] = System.Guid.NewGuid().ToString("D");
                        drNew["fchrReceiptID"] = System.DBNull.Value;
                        drNew["fchrReceiptDetailID"] = System.DBNull.Value;
                        drNew["fchrSN"] = txtSN.ControlValue;
                        drNew["fbitCheck"] = 0;
                        this.dtInputedSN.Rows.Add(drNew);
                    }
                    this.txtSN.ControlValue = string.Empty;
                    this.SetInfo();
                    return true;
                }
                // A rejected serial is also cleared from the box, after the warning.
                this.txtSN.ControlValue = string.Empty;
                return false;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Expands a start and end serial into a range. The varying part runs from the first
        /// differing character to the last position that either differs or holds digits in both
        /// serials. Example: "AB0095X" to "AB0103X" gives startIndex 3 and endIndex 5, the segments
        /// "095" and "103", and the serials AB0095X through AB0103X, nine in all. With isSave true
        /// it only validates and then empties both boxes.
        /// </summary>
        private bool BatchInputSN(bool isSave)
        {
            try
            {
                if (string.IsNullOrEmpty(this.txtStartSN.ControlValue))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0284);
                    return false;
                }
                if (string.IsNullOrEmpty(this.txtEndSN.ControlValue))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0285);
                    return false;
                }
                if (intSNLenth > 0)
                {
                    if (this.txtStartSN.ControlValue.Length != intSNLenth)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0286);
                        return false;
                    }
                    if (this.txtEndSN.ControlValue.Length != intSNLenth)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0287);
                        return false;
                    }
                }
                if (this.txtStartSN.ControlValue.Length != this.txtEndSN.ControlValue.Length)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0288);
                    return false;
                }
                // A range needs two different ends; a single serial goes through the single-entry
                // tab.
                if (this.txtStartSN.ControlValue == this.txtEndSN.ControlValue)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0289);
                    return false;
                }
                char[] chStartSN = this.txtStartSN.ControlValue.ToCharArray();
                char[] chEndSN = this.txtEndSN.ControlValue.ToCharArray();
                int startIndex = 0;
                int endIndex = 0;
                for (int i = 0; i < chStartSN.Length; i++)
                {
                    if (chStartSN[i] != chEndSN[i])
                    {
                        startIndex = i;
                        break;
                    }
                }
                // Scans from the right. A trailing position whose digits match in both serials
                // still joins the range: for "A10" to "A20" endIndex is 2, so the segment runs
                // from 10 to 20, giving 11 serials, not just the one changing digit.
                for (int i = chStartSN.Length - 1; i >= 0; i--)
                {
                    if ((chStartSN[i] != chEndSN[i]) || (Tools.IsNumber(chStartSN[i].ToString()) && Tools.IsNumber(chEndSN[i].ToString())))
                    {
                        endIndex = i;
                        break;
                    }
                }
                // Happens when the backward scan finds no position and endIndex stays 0 while
                // startIndex is higher.
                if (startIndex > endIndex)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0290);
                    return false;
                }
                if (!(Tools.IsNumber(this.txtStartSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1))
                    && Tools.IsNumber(this.txtEndSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1))))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0290);
                    return false;
                }
                if (Tools.ConvertToInt(this.txtStartSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0) >
                    Tools.ConvertToInt(this.txtEndSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0291);
                    return false;
                }
                // Snapshot of the rows entered before the range, used to skip serials that already
                // exist. Deleted rows in the copy are ignored through the CurrentRows filter, so a
                // deleted serial can be added again.
                DataTable dtCopy = this.dtInputedSN.Copy();
                if (!isSave)
                {
                    // end − start is one less than the size of the range, and existing serials are
                    // subtracted from it. The test below therefore refuses the range exactly when
                    // the total would exceed the quantity: with 0 entered and a quantity of 9, the
                    // range 95..103 gives 0 + 8 >= 9, which is false, so the range is accepted. A
                    // quantity of 8 gives 8 >= 8 and the range is refused.
                    int intWillInsertedRowCount = Tools.ConvertToInt(this.txtEndSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0)
                        - Tools.ConvertToInt(this.txtStartSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0);
                    for (int i = Tools.ConvertToInt(this.txtStartSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0); i <= Tools.ConvertToInt(this.txtEndSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0); i++)
                    {
                        string strSN = string.Format("{0}{1}{2}", this.txtStartSN.ControlValue.Substring(0, startIndex), i.ToString(string.Format("{0}", new string('0', endIndex - startIndex + 1))), this.txtStartSN.ControlValue.Substring(endIndex + 1));
                        if (Tools.GetDataTableRowCount(dtCopy) != 0)
                        {
                            // Select compares strings case-insensitively by default, so an exact
                            // string comparison afterwards keeps only real matches.
                            DataRow[] dr = dtCopy.Select(string.Format("fchrSN='{0}'", strSN), "", DataViewRowState.CurrentRows);
                            List<DataRow> drList = new List<DataRow>();
                            foreach (DataRow drTemp in dr)
                            {
                                if (Tools.GetStringColumnValue(drTemp["fchrSN"]) == strSN)
                                {
                                    drList.Add(drTemp);
                                }
                            }
                            dr = drList.ToArray();
                            if (dr.Length > 0)
                            {
                                intWillInsertedRowCount -= 1;
                            }
                        }
                    }
                    // This cap applies whether or not the quantity may change.
                    if (Tools.GetDataTableRowCount(dtInputedSN) + intWillInsertedRowCount >= Math.Abs(
                        Tools.GetDblColumnValue(Tools.GetIndexRow(dtDetail, intCurrentRowIndex)["flotquantity"])))
                    {
                        RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0276, Math.Abs(
                        Tools.GetDblColumnValue(Tools.GetIndexRow(dtDetail, intCurrentRowIndex)["flotquantity"]))));
                        return false;
                    }
                }
                else
                {
                    this.txtStartSN.ControlValue = String.Empty;
                    this.txtEndSN.ControlValue = String.Empty;
                    return true;
                }
                // Builds each serial as prefix + number + suffix. The number is zero-padded to the
                // width of the segment with a custom format of zeros, so 95 in a three-character
                // segment becomes "095".
                for (int i = Tools.ConvertToInt(this.txtStartSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0); i <= Tools.ConvertToInt(this.txtEndSN.ControlValue.Substring(startIndex, endIndex - startIndex + 1), 0); i++)
                {
                    string strSN = string.Format("{0}{1}{2}",
                        this.txtStartSN.ControlValue.Substring(0, startIndex), i.ToString(string.Format("{0}", new string('0', endIndex - startIndex + 1))), this.txtStartSN.ControlValue.Substring(endIndex + 1));
                    if (Tools.GetDataTableRowCount(dtCopy) != 0)
                    {
                        DataRow[] dr = dtCopy.Select(string.Format("fchrSN='{0}'", strSN), "", DataViewRowState.CurrentRows);
                        List<DataRow> drList = new List<DataRow>();
                        foreach (DataRow drTemp in dr)
                        {
                            if (Tools.GetStringColumnValue(drTemp["fchrSN"]) == strSN)
                            {
                                drList.Add(drTemp);
                            }
                        }
                        dr = drList.ToArray();
                        if (dr.Length > 0)
                        {
                            //已存在相同的序列号时不再插入
                            continue;
                        }
                    }
                    DataRow drNew = this.dtInputedSN.NewRow();
                    drNew["fchrID"] = System.Guid.NewGuid().ToString("D");
                    drNew["fchrReceiptID"] = System.DBNull.Value;
                    drNew["fchrReceiptDetailID"] = System.DBNull.Value;
                    drNew["fchrSN"] = strSN;
                    drNew["fbitCheck"] = 0;
                    this.dtInputedSN.Rows.Add(drNew);
                }
                this.SetInfo();
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion

        #region Events
        /// <summary>
        /// Enter in the single box adds a serial, or replaces one in modify mode.
        /// </summary>
        private void txtSN_KeyDown(object sender, gerenalEventAgrs e)
        {
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Return) {
                this.InputSN();
            }
        }
        /// <summary>
        /// Commits the current row, then searches backwards for the nearest detail row whose item
        /// uses serial numbers. If one is found it becomes current, Init reloads its serials, and
        /// the host grid's CurrentRowIndex is set to match. It commits again at the end and raises
        /// FinishClicked a second time if that succeeds. If no earlier row qualifies, the index
        /// stays as it was.
        /// </summary>
        private void btnPri_Click(object sender, EventArgs e)
        {
            if (this.CheckInputSerialNos())
            {
                if (eventFinishClicked != null) { eventFinishClicked(sender, e); }
            }
            for (int i = this.intCurrentRowIndex - 1; i >= 0; i--)
            {
                DataRow dr = Tools.GetIndexRow(this.dtDetail, i);
                if (dr != null)
                {
                    object objIntSNLenth = this.GetItemSNInfo(dr);
                    if (objIntSNLenth != null)
                    {
                        // The index returned by Tools.GetRowIndex is reduced by the number of
                        // deleted detail rows before it is used and sent back to the host grid.
                        this.intCurrentRowIndex = Tools.GetRowIndex(this.dtDetail, i);
                        DataRow[] drDeleted = this.dtDetail.Select(string.Empty, string.Empty, DataViewRowState.Deleted);
                        if (drDeleted.Length > 0)
                        {
                            this.intCurrentRowIndex -= drDeleted.Length;
                        }
                        this.intSNLenth = Tools.GetIntColumnValue(objIntSNLenth);
                        this.Init();
                        if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null
                            && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                        {
                            this.SetInfo(true, dr, Tools.GetDataTableRowCount(this.dtInputedSN), Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]));
                        }
                        this.ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.SetProperty, null, this.ctlGrid, new object[] { this.intCurrentRowIndex });
                        break;
                    }
                }
            }
            if (this.CurrentOperateType == OperateType.CheckInput)
            {
                this.txtCheckSN.Focus();
            }
            else if (this.CurrentOperateType == OperateType.BatchInput)
            {
                this.txtStartSN.Focus();
            }
            else
            {
                this.txtSN.Focus();
            }
            if (this.CheckInputSerialNos())
            {
                if (eventFinishClicked != null) { eventFinishClicked(sender, e); }
            }
        }

        /// <summary>
        /// Same flow as the previous button, searching forward up to the last detail row and
        /// committing only once, before the move.
        /// </summary>
        private void btnNext_Click(object sender, EventArgs e)
        {
            if (this.CheckInputSerialNos())
            {
                if (eventFinishClicked != null) { eventFinishClicked(sender, e); }
            }
            for (int i = this.intCurrentRowIndex + 1; i <= Tools.GetDataTableRowCount(this.dtDetail) - 1; i++)
            {
                DataRow drNow = Tools.GetIndexRow(this.dtDetail, i);
                object objIntSNLenth = this.GetItemSNInfo(drNow);
                if (objIntSNLenth != null)
                {
                    this.intCurrentRowIndex = Tools.GetRowIndex(this.dtDetail, i);
                    DataRow[] drDeleted = this.dtDetail.Select(string.Empty, string.Empty, DataViewRowState.Deleted);
                    if (drDeleted.Length > 0)
                    {
                        this.intCurrentRowIndex -= drDeleted.Length;
                    }
                    this.intSNLenth = Tools.GetIntColumnValue(objIntSNLenth);
                    this.Init();
                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null
                        && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                    {
                        this.SetInfo(true, drNow, Tools.GetDataTableRowCount(this.dtInputedSN), Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]));
                    }
                    this.ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.SetProperty, null, this.ctlGrid, new object[] { this.intCurrentRowIndex });
                    break;
                }
            }
            if (this.CurrentOperateType == OperateType.BatchInput)
            {
                this.txtStartSN.Focus();
            }
            else if (this.CurrentOperateType == OperateType.CheckInput)
            {
                this.txtCheckSN.Focus();
            }
            else
            {
                this.txtSN.Focus();
            }
        }

        /// <summary>
        /// The dialog closes only after a successful commit. A failed check shows a warning and
        /// keeps the dialog open with the entries intact.
        /// </summary>
        private void btnFinish_Click(object sender, EventArgs e)
        {
            if (this.CheckInputSerialNos())
            {
                if (eventFinishClicked != null) { eventFinishClicked(sender, e); }
                this.Close();
            }
        }

        /// <summary>
        /// Closes with Cancel without committing, so working rows never merged by an earlier commit
        /// are dropped.
        /// </summary>
        private void btnQuit_Click(object sender, EventArgs e)
        {
            if (eventQuitClicked != null) { eventQuitClicked(sender, e); }
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// The clicked column decides the action. The delete column marks the row deleted if
        /// deleting is allowed, which removes a new row at once. The serial column copies the value
        /// into txtSN and enters modify mode. The check column toggles the mark, but only while the
        /// check tab is active.
        /// </summary>
        private void dgvSN_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            if (this.dgvSN.Rows == null) { return; }
            if (this.dgvSN.Rows.Count.Equals(0)) { return; }
            if (this.dgvSN.CurrentRow == null) { return; }

            // The single box is emptied on every click, so a half-typed serial is lost even when
            // the click does nothing else.
            this.txtSN.ControlValue = string.Empty;
            if (this.dgvSN.Columns[this.dgvSN.CurrentCell.ColumnIndex].Name.Equals("fchrDelete"))
            {
                if ((this.EnableOperateType & OperateType.Delete) == OperateType.Delete)
                {
                    this.dtInputedSN.Rows[this.GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))].Delete();

                    this.SetInfo();
                    this.CurrentOperateType = OperateType.SingleInput;
                }
            }
            else if (this.dgvSN.Columns[this.dgvSN.CurrentCell.ColumnIndex].Name.Equals("fchrSN"))
            {
                if ((this.EnableOperateType & OperateType.ModifyInput) == OperateType.ModifyInput
                    && (this.CurrentOperateType == OperateType.SingleInput || this.CurrentOperateType == OperateType.ModifyInput))
                {
                    this.txtSN.ControlValue = this.dgvSN.CurrentCell.Value.ToString();
                    this.CurrentOperateType = OperateType.ModifyInput;
                }
            }
            else if (this.dgvSN.Columns[this.dgvSN.CurrentCell.ColumnIndex].Name.Equals("fbitCheck")) 
            {
                if ((this.EnableOperateType & OperateType.CheckInput) == OperateType.CheckInput
                    && this.CurrentOperateType == OperateType.CheckInput)
                {
                    this.dgvSN.CurrentCell.Value = !Tools.GetBoolColumnValue(this.dgvSN.CurrentCell.Value);
                }
            }
        }

        /// <summary>
        /// Draws the 1-based row number right-aligned in the row header, leaving 4 pixels free on
        /// the right.
        /// </summary>
        private void dgvSN_RowPostPaint(object sender, DataGridViewRowPostPaintEventArgs e)
        {
            Rectangle rect = e.RowBounds;
            Point p = rect.Location;
            Rectangle newRect = new Rectangle(p.X, e.RowBounds.Location.Y, this.dgvSN.RowHeadersWidth - 4, e.RowBounds.Height);
            TextRenderer.DrawText(e.Graphics, string.Format("{0}", e.RowIndex + 1), this.dgvSN.RowHeadersDefaultCellStyle.Font, newRect, this.dgvSN.RowHeadersDefaultCellStyle.ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Right);
        }

        /// <summary>
        /// After clearing, focus returns to the input box of the active mode.
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            this.DoClear();
            if (eventClearClicked != null) { eventClearClicked(sender, e); }
            if (this.CurrentOperateType == OperateType.CheckInput)
            {
                this.txtCheckSN.Focus();
            }
            else if (this.CurrentOperateType == OperateType.BatchInput)
            {
                this.txtStartSN.Focus();
            }
            else
            {
                this.txtSN.Focus();
            }
        }

        /// <summary>
        /// Enter in the end box adds the range. Both boxes are emptied afterwards whether or not
        /// the range was accepted.
        /// </summary>
        private void txtEndSN_TextKeyDown(object sender, gerenalEventAgrs e)
        {
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Return) {
                this.BatchInputSN(false);
                this.txtStartSN.ControlValue = string.Empty;
                this.txtEndSN.ControlValue = string.Empty;
            }
        }

        private void dgvSN_KeyDown(object sender, KeyEventArgs e)
        {
        }

        /// <summary>
        /// While modifying, moving to another cell reloads txtSN from that row, so the next Enter
        /// edits the row now selected.
        /// </summary>
        private void dgvSN_CellEnter(object sender, DataGridViewCellEventArgs e)
        {
            if ((this.EnableOperateType & OperateType.ModifyInput) == OperateType.ModifyInput
                    && this.CurrentOperateType == OperateType.ModifyInput)
            {
                this.txtSN.ControlValue = this.dgvSN.CurrentRow.Cells["fchrSN"].Value.ToString();
            }
        }

        /// <summary>
        /// Marks the first working row whose serial equals the typed text. Setting fchrReceiptID to
        /// the row's own fchrID is the marker that the commit copies and that
        /// InsertSerialNoToResultTable reads back as checked. Text that matches no row shows a
        /// warning, and the box is emptied either way.
        /// </summary>
        private void txtCheckSN_TextKeyDown(object sender, gerenalEventAgrs e)
        {
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Return)
            {
                try
                {
                    if (this.CheckSerialNo(this.txtCheckSN.ControlValue))
                    {
                        bool blnHas = false;
                        for (int i = 0; i < Tools.GetDataTableRowCount(dtInputedSN); i++)
                        {
                            if (this.txtCheckSN.ControlValue == Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtInputedSN, i)["fchrSN"]))
                            {
                                Tools.GetIndexRow(this.dtInputedSN, i)["fbitCheck"] = 1;
                                Tools.GetIndexRow(this.dtInputedSN, i)["fchrReceiptID"] = Tools.GetIndexRow(this.dtInputedSN, i)["fchrID"];
                                blnHas = true;
                                break;
                            }
                        }
                        if (!blnHas)
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0292);
                        }
                        this.txtCheckSN.ControlValue = string.Empty;
                        this.SetInfo();
                    }
                    else
                    {
                        this.txtCheckSN.ControlValue = string.Empty;
                    }
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
        }

        /// <summary>
        /// The page's TabIndex sets the mode: 0 is single entry, 1 is range entry, and any other
        /// value is check entry. Only changes where both the old and the new page are known are
        /// handled.
        /// </summary>
        private void tabInPut_Selected(Crownwood.DotNetMagic.Controls.TabControl sender, Crownwood.DotNetMagic.Controls.TabPage oldPage, Crownwood.DotNetMagic.Controls.TabPage newPage)
        {
            if (oldPage != null && newPage != null)
            {

                oldPage.Visible = false;
                newPage.Visible = true;
                if (newPage.TabIndex == 0)
                {
                    this.CurrentOperateType = OperateType.SingleInput;
                }
                else if (newPage.TabIndex == 1)
                {
                    this.CurrentOperateType = OperateType.BatchInput;
                }
                else
                {
                    this.CurrentOperateType = OperateType.CheckInput;
                }
                if (oldPage.Controls.ContainsKey("btnClearForRetail"))
                {
                    oldPage.Controls.RemoveByKey("oldPage.Controls");
                }
                //每个录入页都要有清除按钮
                if (!newPage.Controls.ContainsKey("btnClearForRetail"))
                {
                    UButton btnClearForRetail = new UButton();
                    btnClearForRetail.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
                    btnClearForRetail.AutoSizeWithBackgroudImage = false;
                    btnClearForRetail.BackColor = System.Drawing.Color.Transparent;
                    btnClearForRetail.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
                    btnClearForRetail.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
                    btnClearForRetail.BorderColor = System.Drawing.SystemColors.ControlText;
                    btnClearForRetail.BorderSize = 1F;
                    btnClearForRetail.DialogResult = System.Windows.Forms.DialogResult.None;
                    btnClearForRetail.DisabledBackgroundImage = null;
                    btnClearForRetail.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
                    btnClearForRetail.GroupName = "";
                    btnClearForRetail.HightLightBackColor = System.Drawing.SystemColors.Control;
                    btnClearForRetail.HightLightBackgroundImage = null;
                    btnClearForRetail.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
                    btnClearForRetail.HightLightFont = new System.Drawing.Font("宋体", 9F);
                    btnClearForRetail.HightLightForeColor = System.Drawing.SystemColors.ControlText;
                    btnClearForRetail.IsHightLight = false;
                    btnClearForRetail.IsLinearGradientBack = false;
                    btnClearForRetail.IsRoundCorner = false;
                    btnClearForRetail.LinearGradientFrontColor = System.Drawing.Color.White;
                    btnClearForRetail.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                    btnClearForRetail.LinearGradientScale = 1F;
                    btnClearForRetail.Location = new System.Drawing.Point(521, 6);
                    btnClearForRetail.MouseDownBackColor = System.Drawing.Color.Transparent;
                    btnClearForRetail.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
                    btnClearForRetail.MouseDownFont = new System.Drawing.Font("宋体", 9F);
                    btnClearForRetail.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
                    btnClearForRetail.MouseEnterBackgroundImage = null;
                    btnClearForRetail.Name = "btnClearForRetail";
                    btnClearForRetail.Size = new System.Drawing.Size(92, 37);
                    btnClearForRetail.TabIndex = 10;
                    btnClearForRetail.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_btnClearForRetail_Text;
                    btnClearForRetail.TextImagePadding = 0;
                    btnClearForRetail.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
                    btnClearForRetail.Title = "";
                    btnClearForRetail.TitleFont = new System.Drawing.Font("宋体", 9F);
                    btnClearForRetail.ToolTips = "";
                    btnClearForRetail.VKCode = 0x00;
                    btnClearForRetail.Click += new System.EventHandler(this.btnClear_Click);
                    newPage.Controls.Add(btnClearForRetail);
                }
            }
        }

        /// <summary>
        /// Init must run before SetInfo, because SetInfo reads dtDetail and the working table that
        /// Init sets up.
        /// </summary>
        private void frmSerialNo_Load(object sender, EventArgs e)
        {
            if (blnNotDisplayButton)
            {
                //工具条
                this.btnPri.Visible = false;
                this.btnNext.Visible = false;

                this.panel1.Visible = false;
                this.groupBox4.Visible = false;
                this.groupBox2.Location = new Point(4, 0);
                this.groupBox2.Height = 387;
                // Shrinks the window by the heights of the two hidden areas, 96 + 63 = 159 pixels
                // with the designer sizes.
                this.Height = this.Height - this.groupBox4.Height - this.panel1.Height;
            }
            this.Init();
            this.SetInfo();
        }

        /// <summary>
        /// Switches from the designer's start index 1 to the single-entry page and puts focus in
        /// the single serial box.
        /// </summary>
        private void frmSerialNo_Shown(object sender, EventArgs e)
        {
            this.tabInPut.SelectedIndex = 0;
            this.tabPage1.Select();
            this.txtSN.Focus();
        }
        #endregion

        #region 多语言
        /// <summary>
        /// 客户化初始化多语言
        /// </summary>
        private void CustomApplyUIText()
        {
        }
        /// <summary>
        /// 多语言显示
        /// </summary>
        private void ApplyUIText()
        {
            // Replaces the designer captions with resource strings. The three info labels are
            // overwritten again by SetInfo once the data is loaded.
            this.btnNext.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_btnNext_Text;
            this.btnPri.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_btnPri_Text;
            this.lblInfo3.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_lblInfo3_Text;
            this.lblInfo2.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_lblInfo2_Text;
            this.lblInfo.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_lblInfo_Text;
            this.tabPage1.Title = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_tabPage1_Text;
            this.txtSN.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_txtSN_Caption;
            this.tabPage2.Title = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_tabPage2_Text;
            this.txtStartSN.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_txtStartSN_Caption;
            this.txtEndSN.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_txtEndSN_Caption;
            this.tabPage3.Title = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_tabPage3_Text;
            this.txtCheckSN.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_txtCheckSN_Caption;

            this.fchrID.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrID_HeaderText;
            this.fchrReceiptID.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrReceiptID_HeaderText;
            this.fchrReceiptDetailID.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrReceiptDetailID_HeaderText;
            this.fchrSN.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrSN_HeaderText;
            this.fbitCheck.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fbitCheck_HeaderText;
            this.fchrErrorInfo.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrErrorInfo_HeaderText;
            this.fchrDelete.HeaderText = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_fchrDelete_HeaderText;

            this.btnFinish.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_btnFinish_Text;
            this.btnQuit.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_btnQuit_Text;
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSerialNo_Text;
        }


        #endregion
    }


}
