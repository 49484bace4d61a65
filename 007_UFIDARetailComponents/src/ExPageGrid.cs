/*
 * Wraps an ExUltraGrid in a Windows Forms user control with a pager bar holding first, previous,
 * next and last picture buttons, a rows-per-page box, page and record labels, and a select-all
 * checkbox. A host puts one page of rows in the detail table of a DataSet, with TotalPage and
 * TotalRecord in its ExtendedProperties, assigns it to DataSource and calls DataBind. Each pager
 * button changes pageNum and currentPage and raises PageNumberChanged. After that, rows saved in
 * SelectedDatas are marked again in whatever table the grid then holds. In multi-select mode, row
 * clicks and the select-all box flip the select column and copy rows into or out of SelectedDatas.
 * Rows are matched by every column except the select column.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using System.Xml;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using System.Data;


namespace UFIDA.Retail.Components
{
    /// <summary>
    /// PageDataGrid 的摘要说明。
    /// </summary>
    /// 
    public delegate void CustomEventHandler(object sender, gerenalEventAgrs e);
    /// <summary>
    /// Handler type for grid events whose arguments carry a CustomDataGridEventArgs.
    /// </summary>
    public delegate void CustomDataGridEventHandler(object sender, CustomDataGridEventArgs e);
    /// <summary>
    /// InitializeComponent must run before any other member. PageSize, the labels and the pager
    /// methods all write to the child controls it creates.
    /// </summary>
    public class ExPageGrid : System.Windows.Forms.UserControl
    {
        #region 变量声明
        /// <summary>
        /// Rows per page. The TotalRecord setter divides by this value to derive totalPage, so it
        /// must not be 0.
        /// </summary>
        private int pageSize = 10;
        /// <summary>
        /// The page the pager buttons move between. Each button handler keeps currentPage equal to
        /// it, and SetPageButtonImage picks the button images from it.
        /// </summary>
        private int pageNum = 1;
        private int currentPage = 1;
        /// <summary>
        /// Set either by the TotalRecord setter or from the "TotalPage" extended property in
        /// DataBind. A value of 0 means no data, which blocks the first and last moves and makes
        /// CurrentPage read 0.
        /// </summary>
        private int totalPage = 1;
        private bool hasPageControl = true;
        private System.Windows.Forms.Panel panelPager;
        private System.Windows.Forms.Label lbl_current;
        private System.Windows.Forms.Label lbl_total;
        private System.Windows.Forms.Label lbl_record;
        private ExUltraGrid dataGrid;

        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Raised by the four pager buttons, with the clicked picture box as sender, after pageNum
        /// and currentPage have changed and before saved selections are marked again.
        /// </summary>
        public event System.EventHandler PageNumberChanged;
        public event System.Windows.Forms.KeyEventHandler DataGridKeyDown;
        /// <summary>
        /// Also raised when Enter is pressed in the grid and FillControl has no handler.
        /// </summary>
        public event CustomEventHandler DataGridDoubleClick;
        public event CustomEventHandler DataGridClick;
        /// <summary>
        /// Raised for the Space key only when DataGridKeyDown has no handler.
        /// </summary>
        public event CustomEventHandler SpacePressed;
        public event CustomEventHandler FillControl;
        /// <summary>
        /// Raised with the chkAll checkbox as sender, after the grid's SetSelection call.
        /// </summary>
        public event EventHandler CheckAllClicked;
        /// <summary>
        /// Raised from txtPageSize losing focus, with the text box's own sender and arguments, only
        /// when the page size actually changed.
        /// </summary>
        public event CustomEventHandler PageSizeChanged;
        public event CustomEventHandler DataGridSelectChanged;

        #endregion
        /// <summary>
        /// Gates AddSelectedRow, RemoveSelectedRow and SetSourceTableCheckState. When it is false,
        /// clicks still flip the select column, but SelectedDatas is left alone.
        /// </summary>
        private bool blnMultiSelect;
        public bool IsMultiSelect
        {
            get { return blnMultiSelect; }
            set { blnMultiSelect = value; }
        }

        #region 公开属性

        /// <summary>
        /// The setter also writes the number into txtPageSize, so the box always shows the active
        /// size. That includes int.MaxValue when AllowPager is turned off.
        /// </summary>
        public int PageSize
        {
            get { return pageSize; }
            set
            {
                pageSize = value;
                txtPageSize.ControlValue = pageSize.ToString();
            }
        }

        public int PageNum
        {
            get { return pageNum; }
            set { pageNum = value; }
        }

        /// <summary>
        /// The getter reports 0 while totalPage is 0, so an empty result shows page 0. The setter
        /// changes only currentPage, never pageNum.
        /// </summary>
        public int CurrentPage
        {
            get
            {
                if (totalPage == 0)
                {
                    return 0;
                }
                else
                    return currentPage;
            }
            set { currentPage = value; }
        }

        private int totalRecord;
        /// <summary>
        /// The setter recomputes totalPage by ceiling division. With pageSize 10, 25 records give
        /// 25/10+1 = 3 pages and 30 records give exactly 3 pages. A value of 0 gives 0 pages
        /// without dividing.
        /// </summary>
        public int TotalRecord
        {
            get { return totalRecord; }
            set
            {
                totalRecord = value;
                if (value == 0)
                {
                    totalPage = 0;
                }
                else
                {
                    if (totalRecord % pageSize == 0)
                    {
                        totalPage = totalRecord / pageSize;
                    }
                    else
                    {
                        totalPage = totalRecord / pageSize + 1;
                    }
                }
            }
        }

        /// <summary>
        /// Setting this directly changes neither the labels nor totalRecord.
        /// </summary>
        public int TotalPage
        {
            get { return totalPage; }
            set { totalPage = value; }
        }
        private string dataMember;
        private DataSet ds;
        /// <summary>
        /// DataBind replaces this DataSet with a copy of itself before binding it.
        /// </summary>
        public DataSet DataSource
        {
            get
            {
                return ds;
            }
            set
            {
                ds = value;
            }
        }
        public String DataMember
        {
            set
            {
                dataMember = value;
            }
            get
            {
                return dataMember;
            }
        }

        /// <summary>
        /// After showing or hiding the pager, the setter calls OnSizeChanged so
        /// PageDataGrid_SizeChanged lays out the grid again for the new state.
        /// </summary>
        public bool HasPageControl
        {
            get { return hasPageControl; }
            set
            {
                hasPageControl = value;
                PageControlVisible();
                this.OnSizeChanged(new EventArgs());
            }
        }

        public ExUltraGrid DataGrid
        {
            get { return dataGrid; }
        }
        private string sSql;
        /// <summary>
        /// 查询语句
        /// </summary>
        public string Sql
        {
            get { return sSql; }
            set { sSql = value; }
        }

        /// <summary>
        /// Returns the same grid instance as DataGrid.
        /// </summary>
        public ExUltraGrid DBGrid
        {
            get
            {
                return dataGrid;
            }
        }

        private System.Windows.Forms.CheckBox chkAll;

        /// <summary>
        /// Returns a one-element array. It holds the grid's current row index, counted among the
        /// bound table's non-deleted rows, or -1 when there is no source, no current row, no such
        /// table, or not enough rows. For example, with grid index 2 and rows A, a deleted B, C and
        /// D, the count runs A=0, C=1, D=2 and returns 2.
        /// </summary>
        public object[] CurrentRowIndex
        {
            get
            {
                if (dataGrid.DataSource == null || dataGrid.CurrentRowIndex < 0)
                {
                    return new object[] { -1 };
                }
                else
                {
                    DataSet dtSource = null;
                    DataTable dt = null;
                    // The exact type comparison means a class derived from DataSet or DataTable
                    // matches neither branch, so the property returns -1.
                    if (dataGrid.DataSource.GetType().Equals(typeof(DataSet)))
                    {
                        dtSource = dataGrid.DataSource as DataSet;
                        // The table is picked by the grid's DataMember. If the set has no table of
                        // that name, dt stays null and -1 comes back.
                        if (dtSource.Tables.Contains(((UltraGridBase)this.dataGrid).DataMember))
                            dt = dtSource.Tables[((UltraGridBase)this.dataGrid).DataMember];
                    }
                    else if (dataGrid.DataSource.GetType().Equals(typeof(DataTable)))
                    {
                        dt = dataGrid.DataSource as DataTable;
                    }
                    if (dt == null)
                        return new object[] { -1 };
                    int count = 0;
                    foreach (DataRow dr in dt.Rows)
                    {
                        if (dr.RowState != DataRowState.Deleted)
                        {
                            if (count == dataGrid.CurrentRowIndex)
                            {
                                return new object[] { count };
                            }
                            else
                            {
                                count++;
                            }
                        }
                    }
                    return new object[] { -1 };
                }
            }
        }


        #endregion

        #region 公开方法

        /// <summary>
        /// Has three outcomes. With no DataSet or no detail table, the grid is unbound and the
        /// counters are reset. With an empty detail table, it is bound, reset and returns early,
        /// skipping the checkbox and button-image refresh. Otherwise a copy is bound and the paging
        /// labels are filled from the DataSet's extended properties.
        /// </summary>
        public void DataBind()
        {
            if (ds == null || !ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                dataGrid.DataBind((DataSet)null, ApplicationConstraints.DetailTableName);
                Reset();
            }
            else
            {
                if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
                {
                    dataGrid.DataBind(ds, ApplicationConstraints.DetailTableName);
                    Reset();
                    return;
                }
                // After Reset, totalPage is still 0 here, so CurrentPage reads 0. Setting it to 1
                // makes the label built after totalPage is loaded read page 1.
                if (CurrentPage == 0)
                    CurrentPage = 1;
                // The setter points ds at the copy. From here ds and the grid share that copy, and
                // select-column edits made through the grid do not reach the DataSet object the
                // caller assigned.
                DataSource = ds.Copy();
                dataGrid.DataBind(DataSource, ApplicationConstraints.DetailTableName);
                // Both extended properties must be present and hold integer text. A missing key
                // throws NullReferenceException, and non-numeric text throws FormatException.
                this.totalPage = int.Parse(ds.ExtendedProperties["TotalPage"].ToString());
                // Assigned to the field rather than through TotalRecord, so the setter's
                // recomputation does not overwrite the TotalPage value just read.
                this.totalRecord = int.Parse(ds.ExtendedProperties["TotalRecord"].ToString());
                lbl_total.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0344, totalPage.ToString());
                lbl_current.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0345, CurrentPage.ToString());
                lbl_record.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0346, TotalRecord.ToString());
            }
            // Runs only for a non-empty table or the unbound case. The early return for an empty
            // table skips both calls.
            SetSelectAllCheckBoxStatus();
            SetPageButtonImage();
        }

        public void UncheckAll()
        {
            chkAll.Checked = false;
        }

        /// <summary>
        /// Zeroes the page and record counts and shows 0 in all three labels. currentPage itself is
        /// kept, but CurrentPage reads 0 until totalPage is nonzero again.
        /// </summary>
        public void Reset()
        {
            TotalPage = 0;
            TotalRecord = 0;
            lbl_total.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0344, "0");
            lbl_current.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0345, "0");
            lbl_record.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0346, "0");
        }


        #endregion

        #region 内部函数
        /// <summary>
        /// 是否存在分页
        /// </summary>
        private void PageControlVisible()
        {
            // Only shows or hides the pager panel. The grid's layout is recomputed by the caller
            // through OnSizeChanged.
            if (hasPageControl)
            {
                panelPager.Visible = true;
            }
            else
            {
                panelPager.Visible = false;
            }
        }
        #endregion

        /// <summary>
        /// The order matters. The controls must exist before ApplyUIText and CustomApplyUIText
        /// overwrite the designer texts and tooltips with resource strings, and before SetStyle
        /// sets the back color.
        /// </summary>
        public ExPageGrid()
        {
            InitializeComponent();
            this.ApplyUIText();
            CustomApplyUIText();
            SetStyle();
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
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

        #region 组件设计器生成的代码

        private System.Windows.Forms.ToolTip toolTip1;

        /// <summary>
        /// Base names of .ico files in the image directory. SetPageButtonImage loads them for the
        /// buttons whose move is not possible on the current page.
        /// </summary>
        private string FirstPictureName = "首页(首张)-g";
        private string PreviousPictureName = "上张-g";
        private string NextPictureName = "下一页-g";
        private string LastPictureName = "末张(末页)-g";


        private UNumbericText txtPageSize;
        private System.Windows.Forms.PictureBox pictureBoxFirst;
        private System.Windows.Forms.PictureBox pictureBoxPrevious;
        private System.Windows.Forms.PictureBox pictureBoxNext;
        private System.Windows.Forms.PictureBox pictureBoxLast;
        private System.Windows.Forms.Panel panelDataGrid;

        /// <summary> 
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExPageGrid));
            this.panelPager = new System.Windows.Forms.Panel();
            this.chkAll = new System.Windows.Forms.CheckBox();
            this.txtPageSize = new UNumbericText();
            this.pictureBoxFirst = new System.Windows.Forms.PictureBox();
            this.pictureBoxPrevious = new System.Windows.Forms.PictureBox();
            this.pictureBoxNext = new System.Windows.Forms.PictureBox();
            this.pictureBoxLast = new System.Windows.Forms.PictureBox();
            this.lbl_record = new System.Windows.Forms.Label();
            this.lbl_total = new System.Windows.Forms.Label();
            this.lbl_current = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.dataGrid = new ExUltraGrid();
            this.panelDataGrid = new System.Windows.Forms.Panel();
            this.panelPager.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxFirst)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxPrevious)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxNext)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxLast)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).BeginInit();
            this.panelDataGrid.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelPager
            // 
            this.panelPager.Controls.Add(this.chkAll);
            this.panelPager.Controls.Add(this.txtPageSize);
            this.panelPager.Controls.Add(this.pictureBoxFirst);
            this.panelPager.Controls.Add(this.pictureBoxPrevious);
            this.panelPager.Controls.Add(this.pictureBoxNext);
            this.panelPager.Controls.Add(this.pictureBoxLast);
            this.panelPager.Controls.Add(this.lbl_record);
            this.panelPager.Controls.Add(this.lbl_total);
            this.panelPager.Controls.Add(this.lbl_current);
            this.panelPager.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelPager.Location = new System.Drawing.Point(0, 0);
            this.panelPager.Name = "panelPager";
            this.panelPager.Size = new System.Drawing.Size(821, 32);
            this.panelPager.TabIndex = 8;
            // 
            // chkAll
            // 
            this.chkAll.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.chkAll.AutoSize = true;
            this.chkAll.BackColor = System.Drawing.Color.Transparent;
            this.chkAll.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.chkAll.Location = new System.Drawing.Point(780, 9);
            this.chkAll.Name = "chkAll";
            this.chkAll.Size = new System.Drawing.Size(48, 16);
            this.chkAll.TabIndex = 9;
            this.chkAll.Text = "全选";
            this.chkAll.UseVisualStyleBackColor = false;
            this.chkAll.Visible = false;
            this.chkAll.Click += new System.EventHandler(this.chkAll_Click);
            // 
            // txtPageSize
            // 
            this.txtPageSize.AllowNull = false;
            this.txtPageSize.AutoCaptionWidth = false;
            this.txtPageSize.Caption = "每页行数：";
            this.txtPageSize.ColSpan = 1;
            this.txtPageSize.ControlValue = "100";
            this.txtPageSize.EnableControl = "True";
            this.txtPageSize.Format = "0";
            this.txtPageSize.Location = new System.Drawing.Point(422, 6);
            this.txtPageSize.MaxValue = 200;
            this.txtPageSize.MinValue = 1;
            this.txtPageSize.Name = "txtPageSize";
            this.txtPageSize.QueryValue = "100";
            this.txtPageSize.Size = new System.Drawing.Size(122, 21);
            this.txtPageSize.TabIndex = 10;
            this.txtPageSize.TabStop = false;
            this.txtPageSize.TextBackColor = System.Drawing.SystemColors.Control;
            this.txtPageSize.TextColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.txtPageSize.TextMaxLen = "22";
            this.txtPageSize.ToolTips = "每页行数：";
            this.txtPageSize.TextLeave += new UFIDA.Retail.Components.CustomEventHandler(this.txtPageSize_TextLeave);
            // 
            // pictureBoxFirst
            // 
            this.pictureBoxFirst.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxFirst.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxFirst.Image")));
            this.pictureBoxFirst.Location = new System.Drawing.Point(8, 8);
            this.pictureBoxFirst.Name = "pictureBoxFirst";
            this.pictureBoxFirst.Size = new System.Drawing.Size(20, 16);
            this.pictureBoxFirst.TabIndex = 28;
            this.pictureBoxFirst.TabStop = false;
            this.toolTip1.SetToolTip(this.pictureBoxFirst, "首页");
            this.pictureBoxFirst.Click += new System.EventHandler(this.pictureBoxFirst_Click);
            // 
            // pictureBoxPrevious
            // 
            this.pictureBoxPrevious.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxPrevious.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxPrevious.Image")));
            this.pictureBoxPrevious.Location = new System.Drawing.Point(35, 8);
            this.pictureBoxPrevious.Name = "pictureBoxPrevious";
            this.pictureBoxPrevious.Size = new System.Drawing.Size(24, 16);
            this.pictureBoxPrevious.TabIndex = 27;
            this.pictureBoxPrevious.TabStop = false;
            this.toolTip1.SetToolTip(this.pictureBoxPrevious, "上一页");
            this.pictureBoxPrevious.Click += new System.EventHandler(this.pictureBoxPrevious_Click);
            // 
            // pictureBoxNext
            // 
            this.pictureBoxNext.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxNext.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxNext.Image")));
            this.pictureBoxNext.Location = new System.Drawing.Point(65, 8);
            this.pictureBoxNext.Name = "pictureBoxNext";
            this.pictureBoxNext.Size = new System.Drawing.Size(24, 16);
            this.pictureBoxNext.TabIndex = 26;
            this.pictureBoxNext.TabStop = false;
            this.toolTip1.SetToolTip(this.pictureBoxNext, "下一页");
            this.pictureBoxNext.Click += new System.EventHandler(this.pictureBoxNext_Click);
            // 
            // pictureBoxLast
            // 
            this.pictureBoxLast.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxLast.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxLast.Image")));
            this.pictureBoxLast.Location = new System.Drawing.Point(95, 8);
            this.pictureBoxLast.Name = "pictureBoxLast";
            this.pictureBoxLast.Size = new System.Drawing.Size(24, 16);
            this.pictureBoxLast.TabIndex = 25;
            this.pictureBoxLast.TabStop = false;
            this.toolTip1.SetToolTip(this.pictureBoxLast, "末页");
            this.pictureBoxLast.Click += new System.EventHandler(this.pictureBoxLast_Click);
            // 
            // lbl_record
            // 
            this.lbl_record.AutoSize = true;
            this.lbl_record.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.lbl_record.Location = new System.Drawing.Point(308, 10);
            this.lbl_record.Name = "lbl_record";
            this.lbl_record.Size = new System.Drawing.Size(65, 12);
            this.lbl_record.TabIndex = 7;
            this.lbl_record.Text = "总记录10条";
            // 
            // lbl_total
            // 
            this.lbl_total.AutoSize = true;
            this.lbl_total.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.lbl_total.Location = new System.Drawing.Point(222, 10);
            this.lbl_total.Name = "lbl_total";
            this.lbl_total.Size = new System.Drawing.Size(41, 12);
            this.lbl_total.TabIndex = 6;
            this.lbl_total.Text = "共10页";
            // 
            // lbl_current
            // 
            this.lbl_current.AutoSize = true;
            this.lbl_current.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(108)), ((System.Byte)(175)));
            this.lbl_current.Location = new System.Drawing.Point(118, 10);
            this.lbl_current.Name = "lbl_current";
            this.lbl_current.Size = new System.Drawing.Size(59, 12);
            this.lbl_current.TabIndex = 5;
            this.lbl_current.Text = "当前第1页";
            // 
            // dataGrid
            // 
            this.dataGrid.BandsList = null;
            this.dataGrid.CurrentPage = 1;
            this.dataGrid.CurrentRowIndex = -1;
            this.dataGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGrid.Location = new System.Drawing.Point(0, 0);
            this.dataGrid.Name = "dataGrid";
            this.dataGrid.Size = new System.Drawing.Size(815, 247);
            this.dataGrid.TabIndex = 0;
            this.dataGrid.Template = null;
            this.dataGrid.TemplateDirectoty = null;
            this.dataGrid.DataGridDoubleClick += new UFIDA.Retail.Components.CustomEventHandler(this.dataGrid_DoubleClick);
            this.dataGrid.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dataGrid1_KeyDown);
            this.dataGrid.DataGridSelectChanged += new UFIDA.Retail.Components.CustomEventHandler(this.dataGrid_DataGridSelectChanged);
            this.dataGrid.DataGridClick += new UFIDA.Retail.Components.CustomEventHandler(this.dataGrid_DataGridClick);
            this.dataGrid.MouseMove += new System.Windows.Forms.MouseEventHandler(this.dataGrid_MouseMove);
            // 
            // panelDataGrid
            // 
            this.panelDataGrid.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.panelDataGrid.Controls.Add(this.dataGrid);
            this.panelDataGrid.Location = new System.Drawing.Point(3, 33);
            this.panelDataGrid.Name = "panelDataGrid";
            this.panelDataGrid.Size = new System.Drawing.Size(815, 247);
            this.panelDataGrid.TabIndex = 0;
            // 
            // ExPageGrid
            // 
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.panelDataGrid);
            this.Controls.Add(this.panelPager);
            this.Name = "ExPageGrid";
            this.Size = new System.Drawing.Size(821, 280);
            this.SizeChanged += new System.EventHandler(this.PageDataGrid_SizeChanged);
            this.panelPager.ResumeLayout(false);
            this.panelPager.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxFirst)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxPrevious)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxNext)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxLast)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).EndInit();
            this.panelDataGrid.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        /// <summary>
        /// 当大小改变时，改变panelPager和dataGrid的大小
        /// </summary>
        private void PageDataGrid_SizeChanged(object sender, EventArgs e)
        {
            // With the pager shown, the grid sits below it and loses the pager height plus 10
            // pixels. For example, a control 280 high with a 32-high pager gives a 238-high grid.
            // Without the pager, the grid takes the whole control.
            if (HasPageControl)
            {
                panelPager.Left = 0;
                panelPager.Top = 0;

                dataGrid.Left = 0;
                dataGrid.Top = panelPager.Height;
                dataGrid.Width = this.Width;
                dataGrid.Height = this.Height - panelPager.Height - 10;
            }
            else
            {
                // Hides the panel here as well, so a resize keeps it hidden whenever
                // HasPageControl is false.
                panelPager.Visible = false;

                dataGrid.Left = 0;
                dataGrid.Top = 0;
                dataGrid.Width = this.Width;
                dataGrid.Height = this.Height;
            }
        }

        #region XML

        /// <summary>
        /// Reads grid settings from an XML element. A MultiSelect value of "true", in any case,
        /// sets up the check column and shows select-all. A missing attribute reads as an empty
        /// string and takes the single-select path.
        /// </summary>
        public void InitGrid(XmlElement Root)
        {
            string strValue = Root.GetAttribute("MultiSelect");
            if (strValue != null && strValue.ToLower().Equals("true"))
            {
                IsMultiSelect = true;
                dataGrid.InitGridMutiSelect(Root, true);
                this.chkAll.Visible = true;
            }
            else
            {
                IsMultiSelect = false;
                dataGrid.InitGrid(Root);
            }
            // Binds whatever ds holds at this point. If nothing has been assigned, this clears the
            // grid and sets the labels to 0.
            DataBind();
            HidePager = XmlLibrary.GetBooleanAttribute(Root, "HidePager", false);
            // PageSize is applied only when the attribute exists, so an element without it keeps
            // the current size.
            if (Root.Attributes["PageSize"] != null)
            {
                PageSize = XmlLibrary.GetIntegerAttribute(Root, "PageSize", 20);
            }
            if (Root.Attributes["AllowPager"] != null)
            {
                // Applied last, so AllowPager="false" overrides both the HidePager and PageSize
                // values read above.
                AllowPager = XmlLibrary.GetBooleanAttribute(Root, "AllowPager", true);
            }
            SetPageButtonImage();
        }

        bool allowPager = true;
        /// <summary>
        /// Turning paging off hides the pager and sets PageSize to int.MaxValue. Then any positive
        /// count gives one page: 500 records gives 500 % MaxValue = 500, so 0 + 1 = 1 page. Turning
        /// paging on only shows the pager again and leaves the page size as it is.
        /// </summary>
        public bool AllowPager
        {
            get
            {
                return allowPager;
            }
            set
            {
                allowPager = value;
                if (!allowPager)
                {
                    HidePager = true;
                    PageSize = int.MaxValue;
                }
                else
                    HidePager = false;
            }
        }
        /// <summary>
        /// Reads and writes panelPager.Visible directly, without changing hasPageControl or redoing
        /// the grid layout.
        /// </summary>
        public bool HidePager
        {
            get
            {
                return !panelPager.Visible;
            }
            set
            {
                panelPager.Visible = !value;
            }
        }
        /// <summary>
        /// chkAll is made visible whatever value multiSelectfield has, and the grid is bound again
        /// with the current ds.
        /// </summary>
        public void InitGridMutiSelect(XmlElement Root, bool multiSelectfield)
        {
            IsMultiSelect = multiSelectfield;
            dataGrid.InitGridMutiSelect(Root, multiSelectfield);
            DataBind();
            chkAll.Visible = true;
            SetPageButtonImage();
        }

        /// <summary>
        /// Returns null when the grid source is not a DataSet. The DataTableCollection name indexer
        /// also returns null when the detail table is absent.
        /// </summary>
        private DataTable GetSelectTable()
        {
            DataSet dst = dataGrid.DataSource as DataSet;
            if (dst == null)
            {
                return null;
            }
            DataTable dtCheck = dst.Tables[ApplicationConstraints.DetailTableName];
            return dtCheck;
        }



        /// <summary>
        /// Looks up the display caption for a field name in the UserDefine table, using a
        /// parameterised query on the "SysConn" connection. It takes the first row's value and
        /// returns an empty string for an empty name, no rows, or any exception.
        /// </summary>
        private string GetFreeColumnCaption(string sName)
        {
            string caption = "";

            if (sName == null || sName.Length <= 0)
            {
                return caption;
            }
            try
            {
                DataSet ds = SqlAccess.ExecuteDataset((string)SysPara.GetSysPara("SysConn"), CommandType.Text,
                    "select fchrItemName as caption from UserDefine where fchrFieldName=@FieldName",
                    new SqlParameter("@FieldName", sName));
                if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count <= 0)
                {
                    return "";
                }

                caption = ds.Tables[0].Rows[0]["caption"].ToString();
                if (caption == null)
                {
                    caption = "";
                }
            }
            catch
            {
                caption = "";
            }
            return caption;
        }
        /// <summary>
        /// Maps "R" to Right and "C" to Center, ignoring case. Any other value maps to Left. A null
        /// argument throws NullReferenceException at ToUpper.
        /// </summary>
        private HorizontalAlignment GetAlign(string Align)
        {
            switch (Align.ToUpper())
            {
                case "R":
                    return HorizontalAlignment.Right;
                case "C":
                    return HorizontalAlignment.Center;
                default:
                    return HorizontalAlignment.Left;
            }
        }

        #endregion

        #region 事件
        /// <summary>
        /// Last mouse position over the grid, in grid coordinates. MouseMove updates it.
        /// </summary>
        private Point dataGridMouseLocation;

        /// <summary>
        /// 响应数据表格的按键事件
        /// </summary>
        private void dataGrid1_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // A DataGridKeyDown subscriber receives every key, and the Enter and Space handling
            // below is then skipped entirely.
            if (DataGridKeyDown != null)
            {
                DataGridKeyDown(this, e);
                return;
            }
            // Enter prefers FillControl. Without it, Enter behaves like a double-click on the
            // grid.
            if (e.KeyCode == Keys.Return)
            {
                if (FillControl != null)
                    FillControl(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", e));
                else
                    if (DataGridDoubleClick != null)
                    DataGridDoubleClick(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DataGridDoubleClick", e));
            }
            else if (e.KeyCode == Keys.Space)
            {
                OnSpacePressed(e);
            }
        }

        private void OnSpacePressed(KeyEventArgs e)
        {
            if (SpacePressed != null)
            {
                SpacePressed(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "SpacePressed", e));
            }
        }

        /// <summary>
        /// 响应全选按钮的点击事件
        /// </summary>
        private void chkAll_Click(object sender, System.EventArgs e)
        {
            // The grid's own SetSelection runs first. The select column is then read back row by
            // row: checked rows are added to SelectedDatas, with duplicates skipped by
            // IsRowSelected, and unchecked rows are removed.
            dataGrid.SetSelection(chkAll.Checked);
            OnCheckAllClicked();

            if (dataGrid.DataSource == null)
            {
                return;
            }
            // Reaching this line assumes the grid source is a DataSet. The name indexer returns
            // null when the detail table is missing, which the next check handles.
            DataTable dtCheck = (dataGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            if (dtCheck == null)
            {
                return;
            }
            if (!dtCheck.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }
            bool check;
            foreach (DataRow dr in dtCheck.Rows)
            {
                check = Convert.ToBoolean(dr[ApplicationConstraints.SelectColumnName]);
                if (check)
                {
                    AddSelectedRow(dr);
                }
                else
                {
                    RemoveSelectedRow(dr);
                }
            }
        }

        private void dataGrid_DoubleClick(object sender, gerenalEventAgrs e)
        {
            if (DataGridDoubleClick != null)
            {
                DataGridDoubleClick(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DataGridDoubleClick", e));
            }
        }


        /// <summary>
        /// 响应末页按钮的点击事件
        /// </summary>
        private void pictureBoxLast_Click(object sender, System.EventArgs e)
        {
            // Does nothing when already on the last page or when there are no pages. Unlike Next
            // and Previous, it does not refresh the button images.
            int lastPageNum = totalPage;
            if (pageNum != lastPageNum && totalPage != 0)
            {
                pageNum = lastPageNum;
                currentPage = pageNum;
                OnPageNumberChanged(sender, e);
            }
        }

        /// <summary>
        /// 响应下一页按钮的点击事件
        /// </summary>
        private void pictureBoxNext_Click(object sender, System.EventArgs e)
        {
            // Moves forward only while a later page exists. For example, page 3 of 3 stays at 3,
            // and the images are refreshed either way.
            if (pageNum < totalPage)
            {
                pageNum++;
                currentPage = pageNum;
                OnPageNumberChanged(sender, e);
            }
            SetPageButtonImage();
        }

        /// <summary>
        /// 响应上一页按钮的点击事件
        /// </summary>
        private void pictureBoxPrevious_Click(object sender, System.EventArgs e)
        {
            // Moves back only above page 1.
            if (pageNum > 1)
            {
                pageNum--;
                currentPage = pageNum;
                OnPageNumberChanged(sender, e);
            }
            SetPageButtonImage();
        }

        /// <summary>
        /// 响应首页按钮的点击事件
        /// </summary>
        private void pictureBoxFirst_Click(object sender, System.EventArgs e)
        {
            // Does nothing when already on page 1 or when there are no pages.
            if (pageNum != 1 && totalPage != 0)
            {
                pageNum = 1;
                currentPage = pageNum;
                OnPageNumberChanged(sender, e);
            }
        }



        /// <summary>
        /// Subscribers run first. Saved selections are then marked in the grid's table as it stands
        /// after them, so a subscriber that rebinds the grid gets its matching rows checked.
        /// </summary>
        private void OnPageNumberChanged(object sender, System.EventArgs e)
        {
            if (PageNumberChanged != null)
            {
                PageNumberChanged(sender, e);
            }

            SetSourceTableCheckState();
        }

        /// <summary>
        /// 初始化所有项的勾选状态
        /// </summary>
        private void SetSelectAllCheckBoxStatus()
        {
            // The box starts unchecked and is checked only when every row's select column is true.
            // A single false row, an empty table, or a missing select column leaves it unchecked.
            chkAll.Checked = false;

            if (dataGrid.DataSource == null)
            {
                return;
            }
            DataSet dst = dataGrid.DataSource as DataSet;
            if (dst == null)
            {
                return;
            }
            DataTable dtCheck = dst.Tables[ApplicationConstraints.DetailTableName];
            if (dtCheck == null || dtCheck.Rows.Count == 0)
            {
                return;
            }

            if (!dtCheck.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }
            bool check;
            foreach (DataRow dr in dtCheck.Rows)
            {
                check = Convert.ToBoolean(dr[ApplicationConstraints.SelectColumnName]);
                if (!check)
                {
                    return;
                }
            }
            chkAll.Checked = true;
        }

        /// <summary>
        /// 点击表格项后，设置表格内的勾选状态和dt中相应一项的勾选状态。
        /// </summary>
        private void SetSelectRowCheckBoxStatus()
        {
            // Flips the select value of the table row at the grid's current index. SelectedDatas
            // is left unchanged.
            if (dataGrid.DataSource == null)
            {
                return;
            }
            DataSet dst = dataGrid.DataSource as DataSet;
            if (dst == null)
            {
                return;
            }
            DataTable dtCheck = dst.Tables[ApplicationConstraints.DetailTableName];
            if ((dtCheck == null) || (dtCheck.Rows.Count == 0))
            {
                return;
            }

            if (!dtCheck.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }
            if (dataGrid.CurrentRowIndex < 0)
            {
                return;
            }
            bool check = Convert.ToBoolean(dtCheck.Rows[dataGrid.CurrentRowIndex][ApplicationConstraints.SelectColumnName]);
            dtCheck.Rows[dataGrid.CurrentRowIndex][ApplicationConstraints.SelectColumnName] = !check;
        }

        /// <summary>
        /// 响应数据表格单击事件
        /// </summary>
        private void dataGrid_DataGridClick(object sender, gerenalEventAgrs e)
        {
            // The toggle runs before DataGridClick is raised, so subscribers see the row's new
            // select state.
            CheckOnClick();
            OnDataGridClick(e);
        }

        private void OnDataGridClick(gerenalEventAgrs e)
        {
            if (DataGridClick != null)
            {
                DataGridClick(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DataGridClick", e));
            }
        }

        /// <summary>
        /// 响应单击事件，使选择框的值发生变化
        /// </summary>
        private void CheckOnClick()
        {
            // No current row means the click was not on a data row, so nothing is toggled.
            if (dataGrid.CurrentRowIndex < 0)
            {
                return;
            }

            if (!(dataGrid.DataSource as DataSet).Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                return;
            }
            DataTable dtCheck = (dataGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            if (dtCheck == null)
            {
                return;
            }
            if (!dtCheck.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }
            // The old value decides the list update. For example, a row that was false becomes
            // true and is added to SelectedDatas, while a row that was true becomes false and is
            // removed.
            bool isSelected = Convert.ToBoolean(dtCheck.Rows[dataGrid.CurrentRowIndex][ApplicationConstraints.SelectColumnName]);

            dtCheck.Rows[dataGrid.CurrentRowIndex][ApplicationConstraints.SelectColumnName] = !isSelected;
            if (isSelected)
            {
                RemoveSelectedRow(dtCheck.Rows[dataGrid.CurrentRowIndex]);
            }
            else
            {
                AddSelectedRow(dtCheck.Rows[dataGrid.CurrentRowIndex]);
            }
        }


        private void OnCheckAllClicked()
        {
            if (CheckAllClicked != null)
            {
                CheckAllClicked(chkAll, EventArgs.Empty);
            }
        }

        private void dataGrid_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            dataGridMouseLocation = e.Location;
        }

        /// <summary>
        /// Acts only when the box holds a positive number different from the current size. It then
        /// returns to page 1, caps the value at MaxValue (500 becomes 200), drops saved selections
        /// and raises PageSizeChanged. Non-numeric text throws inside the try and is ignored,
        /// leaving the size unchanged.
        /// </summary>
        private void txtPageSize_TextLeave(object sender, gerenalEventAgrs e)
        {
            try
            {
                if (PageSize != Convert.ToInt32(txtPageSize.ControlValue) && Convert.ToInt32(txtPageSize.ControlValue) > 0)
                {
                    PageNum = 1;
                    CurrentPage = 1;
                    int outValue = Convert.ToInt32(txtPageSize.ControlValue);
                    if (outValue > txtPageSize.MaxValue)
                        PageSize = Convert.ToInt32(txtPageSize.MaxValue);
                    else
                        PageSize = outValue;
                    ClearSelectedDatas();
                    if (PageSizeChanged != null)
                        PageSizeChanged(sender, e);
                }
                // Focus returns to the grid whether or not the size changed.
                DataGrid.Focus();
            }
            catch { }
        }

        /// <summary>
        /// Works in two passes. Icons are first loaded from files for each move that is not
        /// possible, then the embedded resource images are restored for moves that are. At page 1
        /// of 3, First and Previous come from files and Next and Last from resources. At page 1 of
        /// 1, or with no pages, all four come from files.
        /// </summary>
        private void SetPageButtonImage()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExPageGrid));

            if (pageNum <= 1)
            {
                // The file is read from RootDirectory joined with the image directory on every
                // call, and Image.FromFile throws FileNotFoundException if it is absent.
                pictureBoxPrevious.Image = System.Drawing.Image.FromFile(System.IO.Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, PreviousPictureName + ".ico"));
                pictureBoxFirst.Image = System.Drawing.Image.FromFile(System.IO.Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, FirstPictureName + ".ico"));
            }
            if (pageNum == totalPage || totalPage == 0)
            {
                pictureBoxNext.Image = System.Drawing.Image.FromFile(System.IO.Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, NextPictureName + ".ico"));
                pictureBoxLast.Image = System.Drawing.Image.FromFile(System.IO.Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, LastPictureName + ".ico"));
            }

            // Pages strictly between the first and last get all four resource images back.
            if (pageNum > 1 && pageNum < totalPage)
            {
                pictureBoxFirst.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxFirst.Image")));
                pictureBoxLast.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxLast.Image")));
                pictureBoxPrevious.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxPrevious.Image")));
                pictureBoxNext.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxNext.Image")));
            }
            else
                if (pageNum == 1 && pageNum < totalPage)
                {
                    pictureBoxNext.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxNext.Image")));
                    pictureBoxLast.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxLast.Image")));
                }
                else
                    if (totalPage > 1 && pageNum == totalPage)
                    {
                        pictureBoxPrevious.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxPrevious.Image")));
                        pictureBoxFirst.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxFirst.Image")));
                    }
        }

        private void dataGrid_DataGridSelectChanged(object sender, gerenalEventAgrs e)
        {
            if (DataGridSelectChanged != null)
            {
                DataGridSelectChanged(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DataGridSelectChanged", e));
            }
        }


        /// <summary>
        /// Replaces the tooltips set in InitializeComponent with resource strings.
        /// </summary>
        private void CustomApplyUIText()
        {
            toolTip1.SetToolTip(this.pictureBoxFirst, UFIDA_Retail_Components.RES_STR_INFO_0319);
            toolTip1.SetToolTip(this.pictureBoxPrevious, UFIDA_Retail_Components.RES_STR_INFO_0320);
            toolTip1.SetToolTip(this.pictureBoxNext, UFIDA_Retail_Components.RES_STR_INFO_0321);
            toolTip1.SetToolTip(this.pictureBoxLast, UFIDA_Retail_Components.RES_STR_INFO_0322);
        }
        /// <summary>
        /// Replaces the designer captions and label texts with resource strings. DataBind and Reset
        /// later overwrite the three labels with formatted counts.
        /// </summary>
        private void ApplyUIText()
        {
            this.chkAll.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExPageGrid_chkAll_Text;
            this.txtPageSize.Caption = UFIDA_Retail_Components.RES_STR_CONTROL_ExPageGrid_txtPageSize_Caption;
            this.txtPageSize.ToolTips = UFIDA_Retail_Components.RES_STR_CONTROL_ExPageGrid_txtPageSize_ToolTips;
            this.lbl_record.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExPageGrid_lbl_record_Text;
            this.lbl_total.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExPageGrid_lbl_total_Text;
            this.lbl_current.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExPageGrid_lbl_current_Text;
        }
        #endregion

        #region 体现色彩方案修改的地方

        /// <summary>
        /// 体现色彩方案修改的地方 
        /// </summary>
        private void SetStyle()
        {
            // Uses the colour scheme's ExPageGrid colour for the control's back color.
            this.BackColor = Style.Instance.ExPageGridColor;
        }
        #endregion
        #region 体现多选行的处理
        /// <summary>
        /// 判断表是否存在选择的行数据，“选择”列不参与比较
        /// </summary>
        private bool IsRowSelected(DataRow drToSelect)
        {
            // Returns true if any saved row equals drToSelect in every column except the select
            // column, comparing values with Equals by column name. For example, a saved row (Code
            // "A01", Qty 2, Select true) matches a row (Code "A01", Qty 2, Select false).
            // drToSelect must have each of SelectedDatas' column names.
            bool equal = true;
            if (SelectedDatas != null && SelectedDatas.Rows.Count > 0)
            {
                foreach (DataRow dr in SelectedDatas.Rows)
                {
                    equal = true;
                    foreach (DataColumn dc in SelectedDatas.Columns)
                    {
                        if (dc.ColumnName != ApplicationConstraints.SelectColumnName)
                        {
                            if (!dr[dc].Equals(drToSelect[dc.ColumnName]))
                            {
                                equal = false;
                                break;
                            }
                        }
                    }
                    if (equal)
                    {
                        break;
                    }
                }

            }
            else
            {
                equal = false;
            }
            return equal;
        }

        /// <summary>
        /// 向保存选中行数据的表中添加行数据
        /// </summary>
        private void AddSelectedRow(DataRow drToAdd)
        {
            // Does nothing outside multi-select mode or when an equal row is already saved.
            if (!IsMultiSelect)
            {
                return;
            }
            
            bool isExist = IsRowSelected(drToAdd);
            if (!isExist)
            {
                if (SelectedDatas == null)
                {
                    if (!(dataGrid.DataSource as DataSet).Tables.Contains(ApplicationConstraints.DetailTableName))
                    {
                        return;
                    }
                    DataTable dtFromDataGrid = (dataGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                    if (dtFromDataGrid == null)
                    {
                        return;
                    }
                    // The first addition creates SelectedDatas with the grid detail table's
                    // columns but no rows.
                    SelectedDatas = dtFromDataGrid.Clone();
                }
                // Adds a new row built from the values in ItemArray, so later edits to the grid's
                // row do not change the saved row.
                SelectedDatas.Rows.Add(drToAdd.ItemArray);
            }
        }

        /// <summary>
        /// 删除保存所选行数据的表中的行。
        /// </summary>
        private void RemoveSelectedRow(DataRow drToRemove)
        {
            // Removes at most one saved row that matches on every column except the select column.
            if (!IsMultiSelect)
            {
                return;
            }
            if (SelectedDatas != null && SelectedDatas.Rows.Count > 0)
            {
                foreach (DataRow dr in SelectedDatas.Rows)
                {
                    bool equal = true;
                    foreach (DataColumn dc in SelectedDatas.Columns)
                    {
                        if (dc.ColumnName != ApplicationConstraints.SelectColumnName)
                        {
                            if (!dr[dc].Equals(drToRemove[dc.ColumnName]))
                            {
                                equal = false;
                                break;
                            }
                        }
                    }
                    if (equal)
                    {
                        SelectedDatas.Rows.Remove(dr);
                        // The break also ends the foreach right after Remove. Continuing to
                        // enumerate Rows after modifying it would throw InvalidOperationException.
                        break;
                    }
                }
            }


        }

        /// <summary>
        /// 设置数据源的行选择状态。
        /// </summary>
        private void SetSourceDataRowCheckState(DataTable dtSource, DataRow drToSelect, bool check)
        {
            // Sets the select value of the first row in dtSource that matches drToSelect on every
            // non-select column of dtSource. drToSelect must have each of those columns.
            foreach (DataRow dr in dtSource.Rows)
            {
                bool same = true;
                foreach (DataColumn dc in dtSource.Columns)
                {
                    if (dc.ColumnName != ApplicationConstraints.SelectColumnName)
                    {
                        if (!dr[dc.ColumnName].Equals(drToSelect[dc.ColumnName]))
                        {
                            same = false;
                            break;
                        }
                    }
                }
                if (same)
                {
                    dr[ApplicationConstraints.SelectColumnName] = check;
                    break;
                }
            }
        }

        /// <summary>
        /// 设置重新请求后grid数据源内的选择列的选择状态
        /// </summary>
        private void SetSourceTableCheckState()
        {
            // Only sets matches to true and never clears a row. Rows that are not saved keep
            // whatever select value the grid's table already holds.
            if (!IsMultiSelect)
            {
                return;
            }
            if (SelectedDatas == null)
            {
                return;
            }
            if (!(dataGrid.DataSource as DataSet).Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                return;
            }
            DataTable dtFromDataGrid = (dataGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            if (dtFromDataGrid == null)
            {
                return;
            }
            foreach (DataRow dr in SelectedDatas.Rows)
            {
                SetSourceDataRowCheckState(dtFromDataGrid, dr, true);
            }

        }

        /// <summary>
        /// Stored on the grid's dtCheckDatas field rather than in this control. It therefore
        /// survives page changes and the copy DataBind makes, and is shared with the grid.
        /// </summary>
        public DataTable SelectedDatas
        {
            get
            {
                return dataGrid.dtCheckDatas;
            }
            set
            {
                dataGrid.dtCheckDatas = value;
            }
        }

        /// <summary>
        /// 让DataGrid的SelectedDatas为空
        /// </summary>
        public void ClearSelectedDatas()
        {
            // After clearing, the next AddSelectedRow creates the table again from the grid's
            // schema.
            dataGrid.dtCheckDatas = null;
        }
        #endregion
    }
}
