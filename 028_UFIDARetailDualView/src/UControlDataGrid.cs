/*
 * DataGridView subclass that numbers its rows and can grow rows to fit their text. Before a row is
 * painted, it is made taller if autosizing is on and some cell's measured text needs more room.
 * After painting, the 1-based row number is drawn centered in the row header. CurrentRowIndex
 * gives an index view of the current row. The image, border-color and IsFormRetail properties are
 * only stored by this class.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 双屏的销售明细表格：行头显示行号（RowHeaderFont、RowHeaderForeColor）。
    /// </summary>
    public class UControlDataGrid : DataGridView
    {
        /// <summary>
        /// Default font for the row numbers, replaced when RowHeaderFont is set.
        /// </summary>
        private Font rowHeaderFont = new Font("宋体", 9F);
        private Color rowHeaderForeColor = Color.Black;
        private bool isShowRowHead = true;

        [Category("Appearance"), Description("设置控件列头背景图片")]
        public Image ColumnHeaderBackgroudImage { get; set; }

        [Category("Appearance"), Description("设置控件列头右边框颜色")]
        public Color ColumnHeaderBorderRightColor { get; set; }

        [Category("Appearance"), Description("设置控件列头下边框颜色")]
        public Color ColumnHeaderBorderBottomColor { get; set; }

        [Category("Appearance"), Description("设置控件行头背景图片")]
        public Image RowHeaderBackgroundImage { get; set; }

        [Category("Appearance"), Description("设置控件行头高亮时背景图片")]
        public Image RowHeaderHighLightBackgroundImage { get; set; }

        [Category("Appearance"), Description("设置控件行单元格高亮时背景图片")]
        public Image RowCellHighLightBackgroundImage { get; set; }

        [Category("Appearance"), Description("设置是否是被FormRetail调用")]
        public bool IsFormRetail { get; set; }

        [Category("Appearance"), Description("设置控件行头字体颜色")]
        public Color RowHeaderForeColor { get { return rowHeaderForeColor; } set { rowHeaderForeColor = value; } }

        [Category("Appearance"), Description("设置控件行头字体")]
        public Font RowHeaderFont { get { return rowHeaderFont; } set { rowHeaderFont = value; } }

        [Category("Appearance"), Description("设置控件行是否显示行头")]
        public bool IsShowRowHead { get { return isShowRowHead; } set { isShowRowHead = value; } }

        /// <summary>
        /// 当前行索引，没有当前行时为 -1；超出范围的值不改变当前行。
        /// </summary>
        [Browsable(false)]
        public int CurrentRowIndex
        {
            get { return CurrentRow == null ? -1 : CurrentRow.Index; }
            set
            {
                if (value >= 0 && value < Rows.Count)
                {
                    // The current row is moved by making that row's first cell current.
                    CurrentCell = Rows[value].Cells[0];
                }
            }
        }

        /// <summary>
        /// Gives a row the height its text needs when AutoSizeRowsMode asks for it: Mono's
        /// DataGridView leaves rows at RowTemplate.Height and draws no text taller than its cell (a
        /// Chinese fallback font is taller than the font asked for).
        /// </summary>
        protected override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            base.OnRowPrePaint(e);
            // With autosizing off, the row keeps whatever height it already has.
            if (AutoSizeRowsMode == DataGridViewAutoSizeRowsMode.None)
            {
                return;
            }
            DataGridViewRow row = Rows[e.RowIndex];
            // Starting from the current height means this code only ever grows a row, never
            // shrinks it.
            int height = row.Height;
            foreach (DataGridViewCell cell in row.Cells)
            {
                // Only string formatted values are measured, so empty cells and non-text values
                // are skipped.
                string text = cell.FormattedValue as string;
                if (!string.IsNullOrEmpty(text))
                {
                    DataGridViewCellStyle style = cell.InheritedStyle;
                    // Height is the measured text height rounded up, plus the style's vertical
                    // padding, plus a 6-pixel margin. Example: text 17.3 px tall with padding 2
                    // top and 2 bottom gives 18 + 4 + 6 = 28.
                    height = Math.Max(height, (int)Math.Ceiling(e.Graphics.MeasureString(text, style.Font).Height) + style.Padding.Vertical + 6);
                }
            }
            // The height is assigned only when some cell needs more room than the row already has.
            if (height > row.Height)
            {
                row.Height = height;
            }
        }

        protected override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
            base.OnRowPostPaint(e);
            // Row numbers are drawn only when both this class's switch and the grid's own
            // RowHeadersVisible are on.
            if (isShowRowHead && RowHeadersVisible)
            {
                // RowIndex is 0-based, so the first row shows 1.
                string rowNum = (e.RowIndex + 1).ToString();
                SizeF size = e.Graphics.MeasureString(rowNum, rowHeaderFont);
                using (SolidBrush brush = new SolidBrush(rowHeaderForeColor))
                {
                    // Centered horizontally across the header width and vertically within the row.
                    // Example: with RowHeadersWidth 41 and text 9 px wide, x = RowBounds.X + 16.
                    e.Graphics.DrawString(rowNum, rowHeaderFont, brush,
                        e.RowBounds.X + (RowHeadersWidth - size.Width) / 2,
                        e.RowBounds.Y + (e.RowBounds.Height - size.Height) / 2);
                }
            }
        }
    }
}
