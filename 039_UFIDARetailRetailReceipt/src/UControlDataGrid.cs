/*
 * A DataGridView subclass for retail screens. The designer setup fixes header and row heights,
 * enables full-row single selection and allows edits only from code. Under a UI culture other than
 * zh-CN, cells in columns whose Tag is "true" are translated through DatabaseResourceHelper during
 * formatting. Painting overrides draw row numbers into the row header and, in retail mode, mark
 * rows with a negative "flotQuantity" in red and outline stock cells at zero or below. Selection
 * helpers move the current cell to the last row or the row before it, and CurrentRowIndex reads or
 * sets the current row by index. Painting reads RowHeaderFont, RowHeaderForeColor, IsShowRowHead
 * and IsFormRetail.
 */
using System;
using System.Data;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.DBResource;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// UControlDataGrid DataGrid控件
    /// </summary>
    public class UControlDataGrid : System.Windows.Forms.DataGridView
    {
        #region Fields 
        private Color _ColumnHeaderBorderRightColor = Color.Blue;
        private Color _ColumnHeaderBorderBottomColor = Color.Blue;
        /// <summary>
        /// When true, OnRowPostPaint skips drawing row numbers; the retail red marker is still
        /// drawn.
        /// </summary>
        public bool isLowProfile;
        private Color _RowHeaderBorderBottomColor = Color.Black;
        private Color _RowHeaderForeColor = Color.Black;
        /// <summary>
        /// This is the default font for the painted row numbers, measured and drawn in
        /// OnRowPostPaint.
        /// </summary>
        private Font _RowHeaderFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
        private Image _ColumnHeaderBackgroudImage = null;
        private Image _RowHeaderBackgroundImage = null;
        private Image _RowHeaderHighLightBackgroundImage = null;
        private Image _RowCellHighLightBackgroundImage = null;
        private bool _IsShowRowHead = true;
        /// <summary>
        /// This defaults to true, which turns on the retail-specific painting and the two selection
        /// helpers.
        /// </summary>
        private bool _IsFormRetail = true;
        private System.ComponentModel.IContainer components;
        #endregion
        #region Constructors
        public UControlDataGrid()
        {
            InitializeComponent();

            // The culture is checked once, case-insensitively, at construction, so a later change
            // of UI culture does not add or remove the translation handler.
            if (!string.Equals(System.Globalization.CultureInfo.CurrentUICulture.Name, "zh-CN", 
                StringComparison.OrdinalIgnoreCase))
            {
                this.CellFormatting += new DataGridViewCellFormattingEventHandler(CellFormattingWithMultiLanguage);
            }
        }
        #endregion
        #region Properties
        [Category("Appearance"), Description("设置控件列头背景图片")]
        public Image ColumnHeaderBackgroudImage
        {
            get
            {
                return _ColumnHeaderBackgroudImage;
            }
            set
            {
                if (_ColumnHeaderBackgroudImage == null || !_ColumnHeaderBackgroudImage.Equals(value))
                {
                    _ColumnHeaderBackgroudImage = value;
                }
            }
        }
        [Category("Appearance"), Description("设置控件列头右边框颜色")]
        public Color ColumnHeaderBorderRightColor
        {
            get
            {
                return _ColumnHeaderBorderRightColor;
            }
            set
            {
                if (!_ColumnHeaderBorderRightColor.Equals(value))
                {
                    _ColumnHeaderBorderRightColor = value;
                }
            }
        }
        [Category("Appearance"), Description("设置控件列头下边框颜色")]
        public Color ColumnHeaderBorderBottomColor
        {
            get
            {
                return _ColumnHeaderBorderBottomColor;
            }
            set
            {
                if (!_ColumnHeaderBorderBottomColor.Equals(value))
                {
                    _ColumnHeaderBorderBottomColor = value;
                }
            }
        }

        [Category("Appearance"), Description("设置控件行头下边框颜色")]
        public Color RowHeaderBorderBottomColor
        {
            get
            {
                return _RowHeaderBorderBottomColor;
            }
            set
            {
                if (!_RowHeaderBorderBottomColor.Equals(value))
                {
                    _RowHeaderBorderBottomColor = value;
                }
            }
        }
        [Category("Appearance"), Description("设置控件行头背景图片")]
        public Image RowHeaderBackgroundImage
        {
            get
            {
                return _RowHeaderBackgroundImage;
            }
            set
            {
                if (_RowHeaderBackgroundImage == null || !_RowHeaderBackgroundImage.Equals(value))
                {
                    _RowHeaderBackgroundImage = value;
                }
            }
        }
        [Category("Appearance"), Description("设置控件行头字体颜色")]
        public Color RowHeaderForeColor
        {
            get { return _RowHeaderForeColor; }
            set { _RowHeaderForeColor = value; }
        }
        [Category("Appearance"), Description("设置控件行头字体")]
        public Font RowHeaderFont
        {
            get { return _RowHeaderFont; }
            set { _RowHeaderFont = value; }
        }
        [Category("Appearance"), Description("设置控件行头高亮时背景图片")]
        public Image RowHeaderHighLightBackgroundImage
        {
            get { return _RowHeaderHighLightBackgroundImage; }
            set { _RowHeaderHighLightBackgroundImage = value; }
        }
        [Category("Appearance"), Description("设置控件行单元格高亮时背景图片")]
        public Image RowCellHighLightBackgroundImage
        {
            get { return _RowCellHighLightBackgroundImage; }
            set { _RowCellHighLightBackgroundImage = value; }
        }
        [Category("Appearance"), Description("设置控件行是否显示行头")]
        public bool IsShowRowHead
        {
            get { return _IsShowRowHead; }
            set { _IsShowRowHead = value; }
        }
        [Category("Appearance"), Description("设置是否是被FormRetail调用")]
        public bool IsFormRetail
        {
            get { return _IsFormRetail; }
            set { _IsFormRetail = value; }
        }
        #endregion
        #region Others
        protected override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            base.OnRowPrePaint(e);
        }
        protected override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
             base.OnRowPostPaint(e);
            // 显示行标题（默认行头会随着滚动条滚动无法显示序号）
            if (!this.isLowProfile)
            {
                // Row numbers are drawn only for rows at or after the first displayed scrolling
                // row, which keeps numbers visible while scrolling.
                if (this._IsShowRowHead && e.RowIndex >= this.FirstDisplayedScrollingRowIndex)
                {
                    // Row indexes start at 0, so row 0 shows "1".
                    string rowNum = Convert.ToString(e.RowIndex + 1);
                    SizeF widthHeadRow = e.Graphics.MeasureString(rowNum, RowHeaderFont);
                    Rectangle r = GetCellDisplayRectangle(0, e.RowIndex, false);
                    using (SolidBrush brush = new SolidBrush(RowHeaderForeColor))
                    {
                        // X centers the text in the header: with a header width of 41 and a text
                        // width of 9, x = (41 - 9) / 2 + 1 = 17. Y centers the text in the row's
                        // height.
                        e.Graphics.DrawString(rowNum, RowHeaderFont, brush,
                            (float)((RowHeadersWidth - widthHeadRow.Width) / 2 + 1),// 水平居中           
                            (float)(e.RowBounds.Location.Y + (e.RowBounds.Height - widthHeadRow.Height) / 2));
                    }
                }
            }
            if (_IsFormRetail)
            {
                // Only unselected rows get the red marker, so a selected row keeps its selection
                // colors.
                if ((e.State & DataGridViewElementStates.Selected) != DataGridViewElementStates.Selected)
                {
                    // The name indexer throws ArgumentException when the grid has no column named
                    // "flotQuantity", so retail mode needs that column.
                    DataGridViewCell selectCell = this.Rows[e.RowIndex].Cells["flotQuantity"];
                    if (selectCell != null && selectCell.Value != null && selectCell.Value.ToString().Length > 0)
                    {
                        // double.Parse uses the current culture and throws on text that is not a
                        // number.
                        double qty = double.Parse(selectCell.Value.ToString());
                        if (qty < 0)
                        {
                            string rowNum = Convert.ToString(e.RowIndex + 1);
                            SizeF widthHeadRow = e.Graphics.MeasureString(rowNum, RowHeaderFont);
                            //先填充行头背景色，再画上去序号（否则行头背景色会覆盖掉序号）
                            using (SolidBrush brush = new SolidBrush(Color.Red))
                            {
                                // This fills a block the header's width and a fixed 39 pixels tall
                                // from the row's top-left corner. The number is drawn after the
                                // fill so the fill does not cover it.
                                Rectangle rect = new Rectangle(e.RowBounds.X, e.RowBounds.Y, this.RowHeadersWidth, 39);
                                e.Graphics.FillRectangle(brush, rect);
                            }
                            using (SolidBrush brush = new SolidBrush(RowHeaderForeColor))
                            {
                                e.Graphics.DrawString(rowNum, RowHeaderFont, brush,
                                    ((RowHeadersWidth - widthHeadRow.Width) / 2 + 1),// 水平居中           
                                    (e.RowBounds.Location.Y + (e.RowBounds.Height - widthHeadRow.Height) / 2));
                            }
                        }
                    }
                }
            }
        }
        protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            base.OnCellPainting(e);
            if (_IsFormRetail)
            {
                // The check matches by DataPropertyName, not column name, and skips header cells,
                // whose row or column index is -1.
                if (e.ColumnIndex >= 0 && this.Columns[e.ColumnIndex].DataPropertyName == "flotStocksQuantity"
                    && e.RowIndex >= 0 && e.Value != null && e.Value.ToString().Length > 0)
                {
                    double flotStocksQuantity = double.Parse(e.Value.ToString());
                    if (flotStocksQuantity <= 0)
                    {
                        // The default background and content are painted first. Setting e.Handled
                        // then stops the base painting from drawing over the red outline.
                        e.PaintBackground(e.CellBounds, this.Rows[e.RowIndex].Selected);
                        e.PaintContent(e.CellBounds);

                        Rectangle rect = e.CellBounds;
                        // The outline is inset by 1 pixel and 3 pixels narrower and shorter than
                        // the cell: a 100x23 cell at (0,0) gives (1,1,97,20).
                        Rectangle newRect = new Rectangle(rect.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 3, e.CellBounds.Height - 3);
                        e.Graphics.DrawRectangle(new Pen(Color.Red, 2), newRect);
                        e.Handled = true;
                    }
                }
            }
        }
        #endregion
        #region 事件
        protected override void OnCellEnter(DataGridViewCellEventArgs e)
        {
            base.OnCellEnter(e);
        }
        #endregion
        /// <summary>
        /// In retail mode this selects the last row and makes its first visible column the current
        /// cell; if no column is visible, only the selection changes.
        /// </summary>
        public void SelectLastRow()
        { 
            if(this._IsFormRetail)
            { 
                if (Rows.Count > 0)
                {
                    this.Rows[this.Rows.Count - 1].Selected = true;
                    foreach (DataGridViewColumn col in this.Columns)
                    {
                        if (col.Visible)
                        {
                            // The row just selected: Mono's SelectedRows leaves out the new row
                            // that a grid allowing added rows ends with.
                            this.CurrentCell = this.Rows[this.Rows.Count - 1].Cells[col.Index];
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// With two or more rows this selects the second-to-last row; with one row it selects that
        /// row. Because MultiSelect is false, SelectedRows[0] is that row when the current cell is
        /// set.
        /// </summary>
        public void SelectLastNotEmptyRow()
        {
            if (this._IsFormRetail)
            {
                if (Rows.Count > 0)
                {
                    if (this.Rows.Count > 1)
                    {
                        this.Rows[this.Rows.Count - 2].Selected = true;
                    }
                    else
                    {
                        this.Rows[this.Rows.Count - 1].Selected = true;
                    }
                    foreach (DataGridViewColumn col in this.Columns)
                    {
                        if (col.Visible)
                        {
                            this.CurrentCell = this.SelectedRows[0].Cells[col.Index];
                            break;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 当前行索引
        /// </summary>
        public int CurrentRowIndex
        {
            get
            {
                // The getter returns -1 when there is no current row.
                int index = -1;
                if (this.CurrentRow != null)
                    index = this.CurrentRow.Index;
                return index;
            }
            set
            {
                // Values outside 0..Rows.Count-1 are ignored. A valid index moves the current cell
                // to column 0 of that row, so with 5 rows a value of 5 does nothing.
                if ((value >= 0) && (value <= this.Rows.Count - 1))
                {
                    this.CurrentCell = this.Rows[value].Cells[0];
                }

            }
        }

        private void CellFormattingWithMultiLanguage(object sender, DataGridViewCellFormattingEventArgs e)
        {
            // Only the exact Tag text "true" triggers translation; the cell's text is then
            // replaced by the resource string looked up from it.
            if (Columns[e.ColumnIndex].Tag != null && Columns[e.ColumnIndex].Tag.ToString() == "true"
                && e.Value != null)
            {
                e.Value = DatabaseResourceHelper.GetString(e.Value.ToString());
            }
        }

        #region 资源释放
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion 资源释放
        /// <summary>
        /// EditProgrammatically means cells change only from code. Together with FullRowSelect and
        /// MultiSelect = false, the user moves a single whole-row selection, and header and row
        /// heights stay fixed at 23.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle;
            System.Windows.Forms.DataGridViewCellStyle DGVColHeader = new System.Windows.Forms.DataGridViewCellStyle();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();
            // 
            // UCDataGrid
            // 
            this.AllowUserToOrderColumns = true;
            this.AllowUserToResizeRows = false;
            dataGridViewCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
            DGVColHeader.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle.BackColor = System.Drawing.Color.WhiteSmoke;
            this.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle;
            this.BackgroundColor = System.Drawing.Color.White;
            DGVColHeader.BackColor = System.Drawing.SystemColors.Control;
            DGVColHeader.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Bold);
            DGVColHeader.ForeColor = System.Drawing.SystemColors.WindowText;
            DGVColHeader.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            DGVColHeader.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            DGVColHeader.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.ColumnHeadersDefaultCellStyle = DGVColHeader;//用上面的格式化信息刷新DataGridView的显示
            this.ColumnHeadersHeight = 23;//显示出 DataGridView 第一行列标题单元格的高度。
            this.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.MultiSelect = false;
            this.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.RowTemplate.Height = 23;
            this.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
