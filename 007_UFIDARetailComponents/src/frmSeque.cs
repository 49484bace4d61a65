/*
 * Collects a list of serial numbers in a dialog, keeping them as "Seque" child elements, each with
 * a Value attribute, under one XML root element that the caller assigns through SequeData. The
 * caller sets SequeData, SequeLength and SequeNumber and then calls InitForm, which configures the
 * paged grid and shows page 1. Numbers can be typed one at a time, generated from a prefix, a
 * zero-padded numeric range and a suffix, or read line by line from a text file. Each of these
 * paths, and edit and delete, changes the shared XML element and then calls JumpToPage, which
 * rebuilds only the visible page as a DataSet. OK checks the entered count against SequeNumber
 * before closing with DialogResult.OK.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Modal dialog: results are left in the SequeData element, and DialogResult tells the caller
    /// whether to use them.
    /// </summary>
    public class frmSeque : Form
    {
        private ExPageGrid Grid;
        private System.Windows.Forms.TextBox txtSingle;
        private System.Windows.Forms.Button btnContinue;
        private ExTextBox txtPrefix;
        private ExTextBox txtSuffix;
        private ExTextBox txtBeginSeque;
        private ExTextBox txtEndSeque;
        private ExTextBox txtModified;
        private ExTextBox txtExport;
        private System.Windows.Forms.Button btnCreate;
        private System.Windows.Forms.Button btnModified;
        private System.Windows.Forms.Button btnLookup;
        private System.Windows.Forms.Button btnExport;
        private System.Windows.Forms.Button btnDelete;
        private System.Windows.Forms.Button btnClear;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Label lblDesc;
        private System.Windows.Forms.RadioButton radioSingle;
        private System.Windows.Forms.RadioButton radioMulti;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Exact length every serial number must have; checked by single entry, range generation
        /// and file import.
        /// </summary>
        private int m_nSequeLength;// 序列号长度

        private int m_nTotalRecord;// 记录数目

        private int m_nPageNumber;// 当前页数

        private int m_nTotalPage;// 总页数

        /// <summary>
        /// InitGrid copies this value into the grid, replacing the designer's page size of 3, and
        /// CreateCurrentPage slices pages by it.
        /// </summary>
        private int m_nPageSize = 20;// 页面大小

        /// <summary>
        /// Number of serials the caller expects; btnOK_Click compares the entered count with it.
        /// </summary>
        private double m_nSequeNumber;// 录入序列号数目

        /// <summary>
        /// Root element shared by every operation; its children are the entered serial numbers in
        /// display order.
        /// </summary>
        private XmlElement m_elSequeData;

        public frmSeque()
        {
            // ApplyUIText must run after InitializeComponent because it overwrites texts on
            // controls that the designer code creates.
            InitializeComponent();
            ApplyUIText();
            this.BackColor = Style.Instance.MainFormColor;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码
        /// <summary>
        /// Designer layout; the event hookups here connect the grid, text boxes and buttons to the
        /// handlers further down.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSeque));
            this.Grid = new ExPageGrid();
            this.lblDesc = new System.Windows.Forms.Label();
            this.radioSingle = new System.Windows.Forms.RadioButton();
            this.radioMulti = new System.Windows.Forms.RadioButton();
            this.txtSingle = new System.Windows.Forms.TextBox();
            this.btnContinue = new System.Windows.Forms.Button();
            this.txtPrefix = new ExTextBox();
            this.txtSuffix = new ExTextBox();
            this.txtBeginSeque = new ExTextBox();
            this.txtEndSeque = new ExTextBox();
            this.txtModified = new ExTextBox();
            this.txtExport = new ExTextBox();
            this.btnCreate = new System.Windows.Forms.Button();
            this.btnModified = new System.Windows.Forms.Button();
            this.btnLookup = new System.Windows.Forms.Button();
            this.btnExport = new System.Windows.Forms.Button();
            this.btnDelete = new System.Windows.Forms.Button();
            this.btnClear = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.flowLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // Grid
            // 
            this.Grid.AllowPager = true;
            this.Grid.BackColor = System.Drawing.SystemColors.Control;
            this.Grid.CurrentPage = 0;
            this.Grid.DataMember = null;
            this.Grid.DataSource = null;
            this.Grid.Dock = System.Windows.Forms.DockStyle.Top;
            this.Grid.HasPageControl = true;
            this.Grid.HidePager = false;
            this.Grid.Location = new System.Drawing.Point(4, 4);
            this.Grid.Name = "Grid";
            this.Grid.PageNum = 1;
            this.Grid.PageSize = 3;
            this.Grid.Size = new System.Drawing.Size(426, 224);
            this.Grid.Sql = null;
            this.Grid.TabIndex = 0;
            this.Grid.TabStop = false;
            this.Grid.TotalPage = 0;
            this.Grid.TotalRecord = 0;
            this.Grid.DataGridDoubleClick += new CustomEventHandler(this.Grid_DataGridDoubleClick);
            this.Grid.PageNumberChanged += new System.EventHandler(this.Grid_PageNumberChanged);
            // 
            // lblDesc
            // 
            this.lblDesc.AutoSize = true;
            this.lblDesc.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblDesc.Location = new System.Drawing.Point(8, 224);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(314, 12);
            this.lblDesc.TabIndex = 1;
            this.lblDesc.Text = "可输入的序列号个数:100 已经输入的序列号的个数:0";
            // 
            // radioSingle
            // 
            this.radioSingle.Location = new System.Drawing.Point(16, 240);
            this.radioSingle.Name = "radioSingle";
            this.radioSingle.Size = new System.Drawing.Size(104, 24);
            this.radioSingle.TabIndex = 2;
            this.radioSingle.TabStop = true;
            this.radioSingle.Text = "单条录入(&G)";
            this.radioSingle.Click += new System.EventHandler(this.radioButtonClick);
            // 
            // radioMulti
            // 
            this.radioMulti.Location = new System.Drawing.Point(16, 264);
            this.radioMulti.Name = "radioMulti";
            this.radioMulti.Size = new System.Drawing.Size(104, 24);
            this.radioMulti.TabIndex = 5;
            this.radioMulti.TabStop = true;
            this.radioMulti.Text = "连续录入(&L)";
            this.radioMulti.Click += new System.EventHandler(this.radioButtonClick);
            // 
            // txtSingle
            // 
            this.txtSingle.Location = new System.Drawing.Point(104, 240);
            this.txtSingle.Name = "txtSingle";
            this.txtSingle.Size = new System.Drawing.Size(144, 21);
            this.txtSingle.TabIndex = 3;
            this.txtSingle.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtSingle_KeyDown);
            // 
            // btnContinue
            // 
            this.btnContinue.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnContinue.Location = new System.Drawing.Point(252, 240);
            this.btnContinue.Name = "btnContinue";
            this.btnContinue.Size = new System.Drawing.Size(56, 22);
            this.btnContinue.TabIndex = 4;
            this.btnContinue.Text = "继续(&T)";
            this.btnContinue.Click += new System.EventHandler(this.btnContinue_Click);
            // 
            // txtPrefix
            // 
            this.txtPrefix.AllowChars = "";
            this.txtPrefix.AllowSpace = false;
            this.txtPrefix.AutoCaptionWidth = false;
            this.txtPrefix.AutoTitleWidth = "False";
            this.txtPrefix.BackText = null;
            this.txtPrefix.Caption = "前\u3000\u3000缀:";
            this.txtPrefix.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txtPrefix.ColSpan = 1;
            this.txtPrefix.DenyChars = "";
            this.txtPrefix.EnableControl = "True";
            this.txtPrefix.InincludedSQL = "";
            this.txtPrefix.Location = new System.Drawing.Point(104, 264);
            this.txtPrefix.Name = "txtPrefix";
            this.txtPrefix.PasswordChar = "\0";
            this.txtPrefix.QueryValue = "";
            this.txtPrefix.Size = new System.Drawing.Size(128, 21);
            this.txtPrefix.TabIndex = 6;
            this.txtPrefix.TextAlign = "left";
            this.txtPrefix.TextDataType = "text";
            this.txtPrefix.TextImeMode = "NoControl";
            this.txtPrefix.TextMaxLen = "256";
            this.txtPrefix.ToolTips = "前\u3000\u3000缀:";
            this.txtPrefix.Validation = false;
            // 
            // txtSuffix
            // 
            this.txtSuffix.AllowChars = "";
            this.txtSuffix.AllowSpace = false;
            this.txtSuffix.AutoCaptionWidth = false;
            this.txtSuffix.AutoTitleWidth = "False";
            this.txtSuffix.BackText = null;
            this.txtSuffix.Caption = "后\u3000\u3000缀:";
            this.txtSuffix.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txtSuffix.ColSpan = 1;
            this.txtSuffix.DenyChars = "";
            this.txtSuffix.EnableControl = "True";
            this.txtSuffix.InincludedSQL = "";
            this.txtSuffix.Location = new System.Drawing.Point(240, 264);
            this.txtSuffix.Name = "txtSuffix";
            this.txtSuffix.PasswordChar = "\0";
            this.txtSuffix.QueryValue = "";
            this.txtSuffix.Size = new System.Drawing.Size(128, 21);
            this.txtSuffix.TabIndex = 7;
            this.txtSuffix.TextAlign = "left";
            this.txtSuffix.TextDataType = "text";
            this.txtSuffix.TextImeMode = "NoControl";
            this.txtSuffix.TextMaxLen = "256";
            this.txtSuffix.ToolTips = "后\u3000\u3000缀:";
            this.txtSuffix.Validation = false;
            // 
            // txtBeginSeque
            // 
            this.txtBeginSeque.AllowChars = "";
            this.txtBeginSeque.AllowSpace = false;
            this.txtBeginSeque.AutoCaptionWidth = false;
            this.txtBeginSeque.AutoTitleWidth = "False";
            this.txtBeginSeque.BackText = null;
            this.txtBeginSeque.Caption = "开始序号:";
            this.txtBeginSeque.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txtBeginSeque.ColSpan = 1;
            this.txtBeginSeque.DenyChars = "";
            this.txtBeginSeque.EnableControl = "True";
            this.txtBeginSeque.InincludedSQL = "";
            this.txtBeginSeque.Location = new System.Drawing.Point(104, 288);
            this.txtBeginSeque.Name = "txtBeginSeque";
            this.txtBeginSeque.PasswordChar = "\0";
            this.txtBeginSeque.QueryValue = "";
            this.txtBeginSeque.Size = new System.Drawing.Size(128, 21);
            this.txtBeginSeque.TabIndex = 8;
            this.txtBeginSeque.TextAlign = "left";
            this.txtBeginSeque.TextDataType = "text";
            this.txtBeginSeque.TextImeMode = "NoControl";
            this.txtBeginSeque.TextMaxLen = "256";
            this.txtBeginSeque.ToolTips = "开始序号:";
            this.txtBeginSeque.Validation = false;
            // 
            // txtEndSeque
            // 
            this.txtEndSeque.AllowChars = "";
            this.txtEndSeque.AllowSpace = false;
            this.txtEndSeque.AutoCaptionWidth = false;
            this.txtEndSeque.AutoTitleWidth = "False";
            this.txtEndSeque.BackText = null;
            this.txtEndSeque.Caption = "结束序号:";
            this.txtEndSeque.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txtEndSeque.ColSpan = 1;
            this.txtEndSeque.DenyChars = "";
            this.txtEndSeque.EnableControl = "True";
            this.txtEndSeque.InincludedSQL = "";
            this.txtEndSeque.Location = new System.Drawing.Point(240, 288);
            this.txtEndSeque.Name = "txtEndSeque";
            this.txtEndSeque.PasswordChar = "\0";
            this.txtEndSeque.QueryValue = "";
            this.txtEndSeque.Size = new System.Drawing.Size(128, 21);
            this.txtEndSeque.TabIndex = 9;
            this.txtEndSeque.TextAlign = "left";
            this.txtEndSeque.TextDataType = "text";
            this.txtEndSeque.TextImeMode = "NoControl";
            this.txtEndSeque.TextMaxLen = "256";
            this.txtEndSeque.ToolTips = "结束序号:";
            this.txtEndSeque.Validation = false;
            this.txtEndSeque.TextKeyDown += new CustomEventHandler(this.txtEndSequeTextKeyDown);
            // 
            // txtModified
            // 
            this.txtModified.AllowChars = "";
            this.txtModified.AllowSpace = false;
            this.txtModified.AutoCaptionWidth = true;
            this.txtModified.AutoTitleWidth = "True";
            this.txtModified.BackText = null;
            this.txtModified.Caption = "修改(&X):";
            this.txtModified.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txtModified.ColSpan = 1;
            this.txtModified.DenyChars = "";
            this.txtModified.EnableControl = "True";
            this.txtModified.InincludedSQL = "";
            this.txtModified.Location = new System.Drawing.Point(16, 312);
            this.txtModified.Name = "txtModified";
            this.txtModified.PasswordChar = "\0";
            this.txtModified.QueryValue = "";
            this.txtModified.Size = new System.Drawing.Size(232, 21);
            this.txtModified.TabIndex = 11;
            this.txtModified.TextAlign = "left";
            this.txtModified.TextDataType = "text";
            this.txtModified.TextImeMode = "NoControl";
            this.txtModified.TextMaxLen = "256";
            this.txtModified.ToolTips = "修\u3000\u3000改(&X):";
            this.txtModified.Validation = false;
            this.txtModified.TextKeyDown += new CustomEventHandler(this.txtModified_TextKeyDown);
            // 
            // txtExport
            // 
            this.txtExport.AllowChars = "";
            this.txtExport.AllowSpace = false;
            this.txtExport.AutoCaptionWidth = true;
            this.txtExport.AutoTitleWidth = "True";
            this.txtExport.BackText = null;
            this.txtExport.Caption = "从文本文件导入(&P)：";
            this.txtExport.CaptionBackColor = System.Drawing.SystemColors.Control;
            this.txtExport.ColSpan = 1;
            this.txtExport.DenyChars = "";
            this.txtExport.EnableControl = "True";
            this.txtExport.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtExport.InincludedSQL = "";
            this.txtExport.Location = new System.Drawing.Point(16, 336);
            this.txtExport.Name = "txtExport";
            this.txtExport.PasswordChar = "\0";
            this.txtExport.QueryValue = "";
            this.txtExport.Size = new System.Drawing.Size(232, 21);
            this.txtExport.TabIndex = 13;
            this.txtExport.TextAlign = "left";
            this.txtExport.TextDataType = "text";
            this.txtExport.TextImeMode = "NoControl";
            this.txtExport.TextMaxLen = "256";
            this.txtExport.ToolTips = "从文本文件导入(&P))：";
            this.txtExport.Validation = false;
            // 
            // btnCreate
            // 
            this.btnCreate.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnCreate.Location = new System.Drawing.Point(370, 288);
            this.btnCreate.Name = "btnCreate";
            this.btnCreate.Size = new System.Drawing.Size(56, 22);
            this.btnCreate.TabIndex = 10;
            this.btnCreate.Text = "生成(&M)";
            this.btnCreate.Click += new System.EventHandler(this.btnCreate_Click);
            // 
            // btnModified
            // 
            this.btnModified.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnModified.Location = new System.Drawing.Point(252, 312);
            this.btnModified.Name = "btnModified";
            this.btnModified.Size = new System.Drawing.Size(56, 22);
            this.btnModified.TabIndex = 12;
            this.btnModified.Text = "修改(&F)";
            this.btnModified.Click += new System.EventHandler(this.btnModified_Click);
            // 
            // btnLookup
            // 
            this.btnLookup.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnLookup.Location = new System.Drawing.Point(252, 336);
            this.btnLookup.Name = "btnLookup";
            this.btnLookup.Size = new System.Drawing.Size(56, 22);
            this.btnLookup.TabIndex = 14;
            this.btnLookup.Text = "浏览(&U)";
            this.btnLookup.Click += new System.EventHandler(this.btnLookup_Click);
            // 
            // btnExport
            // 
            this.btnExport.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnExport.Location = new System.Drawing.Point(312, 336);
            this.btnExport.Name = "btnExport";
            this.btnExport.Size = new System.Drawing.Size(56, 22);
            this.btnExport.TabIndex = 15;
            this.btnExport.Text = "导入(&E)";
            this.btnExport.Click += new System.EventHandler(this.btnExport_Click);
            // 
            // btnDelete
            // 
            this.btnDelete.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnDelete.Image = ((System.Drawing.Image)(resources.GetObject("btnDelete.Image")));
            this.btnDelete.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnDelete.Location = new System.Drawing.Point(273, 3);
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnDelete.Size = new System.Drawing.Size(72, 26);
            this.btnDelete.TabIndex = 18;
            this.btnDelete.Text = "删除(&D)";
            this.btnDelete.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnDelete.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnDelete.Click += new System.EventHandler(this.btnDelete_Click);
            // 
            // btnClear
            // 
            this.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnClear.Image = ((System.Drawing.Image)(resources.GetObject("btnClear.Image")));
            this.btnClear.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnClear.Location = new System.Drawing.Point(195, 3);
            this.btnClear.Name = "btnClear";
            this.btnClear.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnClear.Size = new System.Drawing.Size(72, 26);
            this.btnClear.TabIndex = 17;
            this.btnClear.Text = "清空(&R)";
            this.btnClear.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnCancel.Location = new System.Drawing.Point(117, 3);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnCancel.Size = new System.Drawing.Size(72, 26);
            this.btnCancel.TabIndex = 20;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnOK.Location = new System.Drawing.Point(351, 3);
            this.btnOK.Name = "btnOK";
            this.btnOK.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnOK.Size = new System.Drawing.Size(72, 26);
            this.btnOK.TabIndex = 19;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.Controls.Add(this.btnOK);
            this.flowLayoutPanel1.Controls.Add(this.btnDelete);
            this.flowLayoutPanel1.Controls.Add(this.btnClear);
            this.flowLayoutPanel1.Controls.Add(this.btnCancel);
            this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanel1.Location = new System.Drawing.Point(4, 373);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.flowLayoutPanel1.Size = new System.Drawing.Size(426, 42);
            this.flowLayoutPanel1.TabIndex = 21;
            // 
            // frmSeque
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(434, 419);
            this.Controls.Add(this.flowLayoutPanel1);
            this.Controls.Add(this.btnExport);
            this.Controls.Add(this.btnLookup);
            this.Controls.Add(this.btnModified);
            this.Controls.Add(this.btnCreate);
            this.Controls.Add(this.txtExport);
            this.Controls.Add(this.txtModified);
            this.Controls.Add(this.txtEndSeque);
            this.Controls.Add(this.txtBeginSeque);
            this.Controls.Add(this.txtSuffix);
            this.Controls.Add(this.txtPrefix);
            this.Controls.Add(this.btnContinue);
            this.Controls.Add(this.txtSingle);
            this.Controls.Add(this.lblDesc);
            this.Controls.Add(this.radioMulti);
            this.Controls.Add(this.radioSingle);
            this.Controls.Add(this.Grid);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSeque";
            this.Padding = new System.Windows.Forms.Padding(4);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "序列号录入";
            this.flowLayoutPanel1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        /// <summary>
        /// 序列号数量
        /// </summary>
        public double SequeNumber
        {
            get { return m_nSequeNumber; }
            set { m_nSequeNumber = value; }
        }

        /// <summary>
        /// 序列号数据
        /// </summary>
        public XmlElement SequeData
        {
            get { return m_elSequeData; }
            // Assigning also resets the page number to 1; a null value is replaced by an empty
            // <Root/> element, so later code can append without null checks.
            set
            {
                m_elSequeData = value;
                m_nPageNumber = 1;
                if (m_elSequeData == null)
                {
                    XmlDocument xml = new XmlDocument();
                    xml.LoadXml("<Root/>");
                    m_elSequeData = xml.DocumentElement;
                    m_nTotalRecord = 0;
                }
                else
                {
                    // The record count is a snapshot taken here; later edits change the child
                    // list, but this field is not updated.
                    m_nTotalRecord = m_elSequeData.ChildNodes.Count;
                }
            }
        }

        #region 分页

        /// <summary>
        /// Stored for callers only; paging in this form goes through Grid.CurrentPage and
        /// Grid.PageNum instead.
        /// </summary>
        public int PageNumber
        {
            get { return m_nPageNumber; }
            set { m_nPageNumber = value; }
        }

        public int PageSize
        {
            get { return m_nPageSize; }
            set { m_nPageSize = value; }
        }

        /// <summary>
        /// In this form, only ConvertToDataSet reads this field; CreateCurrentPage takes the page
        /// count from the grid.
        /// </summary>
        public int TotalPage
        {
            get { return m_nTotalPage; }
            set { m_nTotalPage = value; }
        }

        public int TotalRecord
        {
            // The getter counts the live children, while the setter only writes m_nTotalRecord, so
            // a set value is not read back here.
            get
            {
                return (m_elSequeData == null)
                ? 0 : m_elSequeData.ChildNodes.Count;
            }
            set { m_nTotalRecord = value; }
        }

        #endregion

        public int SequeLength
        {
            get
            {
                return m_nSequeLength;
            }
            set
            {
                m_nSequeLength = value;
            }
        }

        /// <summary>
        /// 初始化界面
        /// </summary>
        public void InitForm()
        {
            // Returns without any setup when SequeData was never assigned, so SequeData must be
            // set before InitForm is called.
            if (m_elSequeData == null)
            {
                return;
            }
            // Writes the required length onto the root, so the element handed back to the caller
            // carries it.
            m_elSequeData.SetAttribute("SerialNoLen", m_nSequeLength.ToString());
            // The grid must be configured before JumpToPage binds the first page to it.
            InitGrid();
            radioSingle.Select();
            JumpToPage(1);
        }

        #region 初始化
        /// <summary>
        /// Initial form grid
        /// </summary>
        private void InitGrid()
        {
            XmlDocument xml = new XmlDocument();
            // Two read-only columns, mapped to flotNo and fchrSeque, the same names used by the
            // DataTables built below.
            xml.LoadXml(@"<ListGrid Assembly='1' ControlType='7' Name='MainDataGrid' Captions='序号,序列号' Aligns='C,C' Widths='60,240' MappingNames='flotNo,fchrSeque' Formats=',' Controls='No,No' Properties='No,No' ColumnType='T,T' ReadOnlys='1,1' ReadOnly='0'/>");
            Grid.PageSize = m_nPageSize;
            Grid.InitGrid(xml.DocumentElement);
            Grid.TotalRecord = m_nTotalRecord;
        }
        #endregion

        /// <summary>
        /// 将XmlElement转换成DataSet
        /// </summary>
        /// <returns></returns>
        private DataSet ConvertToDataSet()
        {
            DataTable tbl = new DataTable(ApplicationConstraints.DetailTableName);

            tbl.Columns.Add(new DataColumn("flotNo", typeof(Int32)));
            tbl.Columns.Add(new DataColumn("fchrSeque", typeof(string)));
            DataRow dr;

            // Expects every child to carry a No attribute that parses as an integer; Int32.Parse
            // throws otherwise.
            foreach (XmlElement el in m_elSequeData.ChildNodes)
            {
                dr = tbl.NewRow();
                dr["flotNo"] = Int32.Parse(el.GetAttribute("No"));
                dr["fchrSeque"] = el.GetAttribute("Value");
                tbl.Rows.Add(dr);
            }
            // The extended properties come from the stored fields m_nTotalPage and m_nTotalRecord,
            // not from the live child count.
            return new DataSet(ApplicationConstraints.DetailTableName)
            {
                Tables = { tbl },
                ExtendedProperties =
                    {
                        {"TotalPage", m_nTotalPage},
                        {"TotalRecord", m_nTotalRecord}
                    }
            };
        }
        /// <summary>
        /// 取得当前页面的数据集,pageNumber从1开始
        /// </summary>
        /// <returns>The result data table.</returns>
        private DataSet CreateCurrentPage(int pageNumber)
        {
            // The page count comes from the grid; when it is 0 the method returns null, and
            // JumpToPage then binds a null data source.
            int totalPage = Grid.TotalPage;

            if (totalPage == 0)
                return null;

            // Requests past the end are clamped to the last page, so a stale page number after
            // deletions still shows data.
            if (pageNumber > totalPage)
            {
                pageNumber = totalPage;
            }

            DataSet dsSeque = new DataSet(ApplicationConstraints.DetailTableName);
            DataTable tbl = new DataTable(ApplicationConstraints.DetailTableName);
            tbl.Columns.Add(new DataColumn("flotNo", typeof(Int32)));
            tbl.Columns.Add(new DataColumn("fchrSeque", typeof(string)));
            int nBegin = 0;
            int nEnd = 0;
            // Example with page size 20, page 3 and 45 children: nBegin is 40, nEnd is 60 and is
            // clamped to 45, so the rows come from children 40 to 44.
            nBegin = m_nPageSize * (pageNumber - 1);
            nEnd = m_nPageSize * (pageNumber);

            if (nEnd > m_elSequeData.ChildNodes.Count)
            {
                nEnd = m_elSequeData.ChildNodes.Count;
            }

            for (int i = nBegin; i < nEnd; i++)
            {
                XmlElement el = m_elSequeData.ChildNodes[i] as XmlElement;
                DataRow dr = tbl.NewRow();

                // The number column shows the child's zero-based index in the whole list (40 to 44
                // in the example), not its position within the page.
                dr["flotNo"] = i;
                dr["fchrSeque"] = el.GetAttribute("Value");
                tbl.Rows.Add(dr);
            }

            dsSeque.Tables.Add(tbl);
            dsSeque.ExtendedProperties.Add("TotalPage", Grid.TotalPage);
            dsSeque.ExtendedProperties.Add("TotalRecord", m_elSequeData.ChildNodes.Count);
            return dsSeque;
        }

        /// <summary>
        /// Checks the range-generation inputs in order and stops at the first failure, after
        /// showing a warning for it.
        /// </summary>
        private bool CheckValid(string sBegin, string sEnd, string sPrefix, string sSuffix)
        {
            if (sBegin == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0257);
                return false;
            }
            if (sEnd == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0258);
                return false;
            }
            // Both values must pass Tools.IsNumber before any int.Parse below runs.
            if (!Tools.IsNumber(sBegin))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0259);
                return false;
            }
            if (!Tools.IsNumber(sEnd))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0260);
                return false;
            }

            // Begin and end must have the same width, because CreateMultiLineSequeNo pads every
            // generated number to the width of the begin text.
            if (sBegin.Length != sEnd.Length)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0261);
                return false;
            }
            if (int.Parse(sBegin) >= int.Parse(sEnd))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0262);
                return false;
            }
            // Example: prefix "AB", suffix "X" and begin "0001" give 2 + 1 + 4 = 7, which must
            // equal the required serial length.
            if (sPrefix.Length + sSuffix.Length + sBegin.Length != m_nSequeLength)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0263 + m_nSequeLength.ToString() + UFIDA_Retail_Components.RES_STR_INFO_0264);
                return false;
            }
            // Caps one generation at end minus begin of 1000, which means up to 1001 numbers, and
            // both ends at 10000.
            if (int.Parse(sEnd) - int.Parse(sBegin) > 1000)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0265);
                return false;
            }
            if (int.Parse(sBegin) > 10000)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0266);
                return false;
            }
            if (int.Parse(sEnd) > 10000)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0267);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Appends one element for each integer from begin to end inclusive, skipping values
        /// already present; existing entries are never replaced.
        /// </summary>
        private void CreateMultiLineSequeNo(string sPrefix, string sSuffix, string sBegin, string sEnd)
        {
            int nWidth = sBegin.Length;
            string sPadding = new string('0', nWidth);
            XmlElement parent = m_elSequeData;
            for (int i = Int32.Parse(sBegin); i <= Int32.Parse(sEnd); i++)
            {
                // Zero-padding then keeping the last nWidth characters: with begin "0098", i = 99
                // gives "000099", cut to "0099", then with prefix "SN" and suffix "A" becomes
                // "SN0099A".
                string sSeque = sPadding + i.ToString();
                sSeque = sSeque.Substring(sSeque.Length - nWidth);
                sSeque = sPrefix + sSeque + sSuffix;
                // Each check scans the whole list, including numbers added earlier in this loop.
                if (!IsExist(sSeque, 0))
                {
                    XmlElement el = parent.OwnerDocument.CreateElement("Seque");
                    el.SetAttribute("Value", sSeque);
                    parent.AppendChild(el);
                }
            }
            // The grid's record count is refreshed before jumping, because CreateCurrentPage
            // depends on the grid's page count.
            Grid.TotalRecord = m_elSequeData.ChildNodes.Count;
            JumpToPage(1);
        }

        #region Control

        /// <summary>
        /// True switches to range mode (prefix, suffix, begin, end, create); false switches to
        /// single-entry mode.
        /// </summary>
        private void EnableInoutControl(bool bLock)
        {
            txtSingle.Enabled = !bLock;
            btnContinue.Enabled = !bLock;
            txtPrefix.Enabled = bLock;
            txtSuffix.Enabled = bLock;
            txtBeginSeque.Enabled = bLock;
            txtEndSeque.Enabled = bLock;
            btnCreate.Enabled = bLock;
        }
        #endregion

        #region IsExist From XmlElement
        /// <summary>
        /// Linear search over Value attributes; iType does not affect the result.
        /// </summary>
        private bool IsExist(string sNo, int iType)
        {
            for (int i = 0; i < m_elSequeData.ChildNodes.Count; i++)
            {
                XmlElement el = m_elSequeData.ChildNodes[i] as XmlElement;
                string sValue = el.GetAttribute("Value");
                if (sNo == sValue)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Unlike IsExist, skips non-element nodes and matches only elements named "Seque"; returns
        /// null when nothing matches.
        /// </summary>
        private XmlNode FindSequeNode(string sValue)
        {
            foreach (XmlNode node in m_elSequeData.ChildNodes)
            {
                XmlElement el = node as XmlElement;
                if (el != null && el.Name == "Seque" && el.GetAttribute("Value") == sValue)
                {
                    return node;
                }
            }
            return null;
        }
        #endregion

        #region 单个输入
        /// <summary>
        /// Shared by single entry and edit; on failure it warns and returns focus to whichever
        /// input control was passed in.
        /// </summary>
        private bool SingleCheckVaild(Control txtInput, string sValue)
        {
            if (sValue == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0268);
                txtInput.Focus();
                return false;
            }
            if (sValue.IndexOf(" ") != -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0269);
                txtInput.Focus();
                return false;
            }
            // Only the length is checked here; the content is not checked, apart from the space
            // test above.
            if (sValue.Length != m_nSequeLength)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0270 + m_nSequeLength + UFIDA_Retail_Components.RES_STR_INFO_0264);
                txtInput.Focus();
                return false;
            }
            // A duplicate of any existing entry is rejected, which is why an unchanged edit must
            // return before reaching this check.
            if (IsExist(sValue, 0))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0271);
                txtInput.Focus();
                return false;
            }
            return true;
        }

        private void btnContinueClick()
        {
            if (!SingleCheckVaild(txtSingle, txtSingle.Text))
            {
                return;
            }
            // 将输入的序列号加到缓存数据里面
            AppendSingleValueSequeData(txtSingle.Text);
            // New entries are appended at the end, so jumping to the grid's last page brings the
            // added number into view.
            JumpToPage(Grid.TotalPage);
            // Clearing and refocusing lets the next value be scanned or typed at once.
            txtSingle.Text = "";
            txtSingle.Focus();
        }

        /// <summary>
        /// 跳转到指定页
        /// </summary>
        /// <param name="n"></param>
        private void JumpToPage(int n)
        {
            // Order matters: the page DataSet is built first, then the grid's page markers are
            // set, then DataBind renders it, and the label is refreshed last.
            Grid.DataSource = CreateCurrentPage(n);
            Grid.CurrentPage = n;
            Grid.PageNum = n;
            Grid.DataMember = ApplicationConstraints.DetailTableName;
            Grid.DataBind();
            ShowDesc();
        }

        private void AppendSingleValueSequeData(string sNo)
        {
            // The new element is created from the root's own document, which AppendChild requires.
            XmlElement el = m_elSequeData.OwnerDocument.CreateElement("Seque");
            el.SetAttribute("Value", sNo);
            m_elSequeData.AppendChild(el);
            Grid.TotalRecord = m_elSequeData.ChildNodes.Count;
        }
        #endregion

        /// <summary>
        /// 状态栏显示
        /// </summary>
        private void ShowDesc()
        {
            // The label shows the required length, the expected count and the current number of
            // entries.
            lblDesc.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0272, m_nSequeLength.ToString(), m_nSequeNumber.ToString(), m_elSequeData.ChildNodes.Count.ToString());
        }

        #region 序列号复合输入

        private void btnCreateClick()
        {
            string sPrefix = txtPrefix.ControlValue;
            string sSuffix = txtSuffix.ControlValue;
            string sBegin = txtBeginSeque.ControlValue;
            string sEnd = txtEndSeque.ControlValue;
            if (!CheckValid(sBegin, sEnd, sPrefix, sSuffix))
            {
                return;
            }
            // The wait cursor covers the generation loop, which can add up to 1001 entries with a
            // full duplicate scan for each.
            Cursor preCursor = Cursor.Current;
            Cursor.Current = Cursors.WaitCursor;
            CreateMultiLineSequeNo(sPrefix, sSuffix, sBegin, sEnd);
            Cursor.Current = preCursor;
        }
        #endregion

        #region 修改序列号
        private void btnModifiedClick()
        {
            // Tag holds the value picked by double-clicking the grid; null means no row has been
            // picked yet.
            if (txtModified.Tag == null)
            {
                return;
            }
            string sSequeOldValue = txtModified.Tag.ToString();
            // An unchanged value returns here, because SingleCheckVaild would otherwise reject it
            // as a duplicate of itself.
            if (sSequeOldValue == txtModified.ControlValue)
            {
                return;
            }
            if (!SingleCheckVaild(txtModified, txtModified.ControlValue))
            {
                return;
            }
            ReplaceItemFromData(txtModified.ControlValue, sSequeOldValue);
            // Re-renders the current page so the edited value appears in the same row.
            JumpToPage(Grid.CurrentPage);
            txtModified.Tag = "";
            txtModified.ControlValue = "";
            txtModified.Focus();
        }

        /// <summary>
        /// The replacement takes the old element's position in the list, so the order is kept, but
        /// only a Value attribute is written to it.
        /// </summary>
        private void ReplaceItemFromData(string sSequeValue, string sSequeOldValue)
        {
            XmlElement el = m_elSequeData.OwnerDocument.CreateElement("Seque");
            el.SetAttribute("Value", sSequeValue);
            m_elSequeData.ReplaceChild(el, FindSequeNode(sSequeOldValue));
        }
        #endregion

        #region 删除条码
        /// <summary>
        /// An empty value does nothing; a value not in the list shows a warning; otherwise the node
        /// is removed and the current page is redrawn.
        /// </summary>
        private void RemoveItemFromData(string sValue)
        {
            if (sValue == "")
            {
                return;
            }
            XmlNode node = FindSequeNode(sValue);
            if (node == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0273);
                return;
            }
            m_elSequeData.RemoveChild(node);
            JumpToPage(Grid.CurrentPage);
            Grid.Focus();
        }
        #endregion

        #region 数据导入
        /// <summary>
        /// Reads the file line by line and appends each line that has exactly the required length
        /// and is not already in the list; other lines are skipped silently.
        /// </summary>
        private void btImportFile(string sFileName)
        {
            if (sFileName == "") return;
            using (StreamReader sr = new StreamReader(sFileName))
            {
                string temp;
                while ((temp = sr.ReadLine()) != null)
                {
                    // Because IsExist sees lines appended earlier in this loop, repeated lines in
                    // the file are added only once.
                    if (temp.Length == m_nSequeLength && !IsExist(temp, 0))
                    {
                        XmlElement el = m_elSequeData.OwnerDocument.CreateElement("Seque");
                        el.SetAttribute("Value", temp);
                        m_elSequeData.AppendChild(el);
                    }
                }
            }
            // The grid's record count is updated before the jump so that its page count matches
            // the new list.
            Grid.TotalRecord = m_elSequeData.ChildNodes.Count;
            JumpToPage(1);
            ShowDesc();
        }

        #endregion

        private void Grid_PageNumberChanged(object sender, EventArgs e)
        {
            // The grid raises this when its pager moves; the page is rebuilt from the XML for the
            // new page number.
            JumpToPage(Grid.PageNum);
        }

        private void Grid_DataGridDoubleClick(object sender, gerenalEventAgrs e)
        {
            DataSet ds = Grid.DataSource;
            // CurrentRowIndex indexes the current page's table, not the full list.
            txtModified.ControlValue = ds.Tables[0].Rows[Grid.DataGrid.CurrentRowIndex]["fchrSeque"].ToString();
            // The original value saved in Tag is what btnModifiedClick looks up and replaces.
            txtModified.Tag = txtModified.ControlValue; // 备份原始序列号，以在修改的时候先删掉之前序列号
        }

        private void btnClear_Click(object sender, EventArgs e)
        {
            // XmlElement.RemoveAll also strips the root's attributes, including the SerialNoLen
            // attribute written by InitForm.
            m_elSequeData.RemoveAll();
            Grid.DataSource = null;
            Grid.DataBind();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// Both radio buttons share this handler; the sender's Name decides the mode.
        /// </summary>
        private void radioButtonClick(object sender, EventArgs e)
        {
            RadioButton radio = sender as RadioButton;
            EnableInoutControl(radio.Name == "radioMulti");
        }

        private void btnCreate_Click(object sender, EventArgs e)
        {
            btnCreateClick();
        }

        private void btnContinue_Click(object sender, EventArgs e)
        {
            btnContinueClick();
        }

        /// <summary>
        /// Enter in the single box does the same as the Continue button.
        /// </summary>
        private void txtSingle_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                btnContinueClick();
            }
        }
        private void btnModified_Click(object sender, EventArgs e)
        {
            btnModifiedClick();
        }

        /// <summary>
        /// Enter in the end-number box starts range generation, the same as the Create button.
        /// </summary>
        private void txtEndSequeTextKeyDown(object sender, gerenalEventAgrs e)
        {
            // The wrapped KeyEventArgs comes through SourceArgs on the control's custom event
            // arguments.
            KeyEventArgs key = e.SourceArgs as KeyEventArgs;
            if (key.KeyCode == Keys.Return)
            {
                btnCreateClick();
            }
        }

        /// <summary>
        /// Enter in the edit box applies the edit, the same as the Modify button.
        /// </summary>
        private void txtModified_TextKeyDown(object sender, gerenalEventAgrs e)
        {
            KeyEventArgs key = e.SourceArgs as KeyEventArgs;
            if (key.KeyCode == Keys.Return)
            {
                btnModifiedClick();
            }
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            // Returns when there is no bound page or it has no rows; otherwise deletes the value
            // in the selected row.
            DataSet ds = Grid.DataSource;
            if (ds == null)
            {
                return;
            }
            if (ds.Tables[0].Rows.Count <= 0)
            {
                return;
            }
            string sValue = ds.Tables[0].Rows[Grid.DataGrid.CurrentRowIndex]["fchrSeque"].ToString();
            RemoveItemFromData(sValue);
        }

        /// <summary>
        /// Example with SequeNumber 5: 6 entries are always refused; 3 entries are refused only
        /// when the CtrlSerialQuantity system parameter is "1"; 5 entries pass.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            if (TotalRecord > m_nSequeNumber)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0274);
                return;
            }

            string ctrlSerialQuantity = SysPara.GetSysPara("CtrlSerialQuantity").ToString();
            if (ctrlSerialQuantity == "1" && TotalRecord != m_nSequeNumber)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0275);
                return;
            }
            // Setting DialogResult closes the form when it is shown modally; no explicit Close is
            // needed, unlike the cancel path.
            DialogResult = DialogResult.OK;
        }

        #region Open Text
        /// <summary>
        /// Only fills the path box; the file is read when the import button calls btImportFile.
        /// </summary>
        private void btnLookup_Click(object sender, EventArgs e)
        {
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*";
            dlg.FilterIndex = 1;
            dlg.RestoreDirectory = true;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                txtExport.ControlValue = dlg.FileName;
            }
        }

        private void btnExport_Click(object sender, EventArgs e)
        {
            btImportFile(txtExport.ControlValue);
        }
        #endregion

        #region 语言描述

        private void CustomApplyUIText()
        {

        }

        /// <summary>
        /// Replaces the designer's captions, texts and tooltips with resource strings, so the text
        /// shown comes from the resource table.
        /// </summary>
        private void ApplyUIText()
        {
            this.lblDesc.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_lblDesc_Text;
            this.radioSingle.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_radioSingle_Text;
            this.radioMulti.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_radioMulti_Text;
            this.btnContinue.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnContinue_Text;
            this.txtPrefix.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtPrefix_Caption;
            this.txtPrefix.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtPrefix_ToolTips;
            this.txtSuffix.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtSuffix_Caption;
            this.txtSuffix.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtSuffix_ToolTips;
            this.txtBeginSeque.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtBeginSeque_Caption;
            this.txtBeginSeque.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtBeginSeque_ToolTips;
            this.txtEndSeque.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtEndSeque_Caption;
            this.txtEndSeque.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtEndSeque_ToolTips;
            this.txtModified.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtModified_Caption;
            this.txtModified.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtModified_ToolTips;
            this.txtExport.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtExport_Caption;
            this.txtExport.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_txtExport_ToolTips;
            this.btnCreate.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnCreate_Text;
            this.btnModified.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnModified_Text;
            this.btnLookup.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnLookup_Text;
            this.btnExport.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnExport_Text;
            this.btnDelete.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnDelete_Text;
            this.btnClear.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnClear_Text;
            this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_btnOK_Text;
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSeque_Text;
        }
        #endregion
    }
}
