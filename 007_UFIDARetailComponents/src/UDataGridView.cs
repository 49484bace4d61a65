/*
 * A DataGridView subclass that paints its headers and selected rows with tiled images and draws
 * 1-based row numbers in the row header area. The constructor runs the designer setup, then
 * InitGridStyle, which replaces several of those values with resource images, fonts and colors.
 * Under a UI culture other than zh-CN, it also hooks CellFormatting to translate the values of
 * tagged columns. OnCellPainting takes over header cells, and OnRowPrePaint takes over selected
 * rows. OnRowPostPaint redraws row header backgrounds, numbers and the current-row highlight after
 * each row is painted. OnCellEnter gives entered cells selection colors equal to their normal row
 * colors, so the image highlight is what marks the selection.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Components.Properties;
using UFIDA.Retail.DBResource;

namespace UFIDA.Retail.Components
{
    public class UDataGridView : DataGridView
    {
        #region  Fileds
        private IContainer components;
        /// <summary>
        /// Used for header cell borders drawn in OnCellPainting, together with the bottom color
        /// below.
        /// </summary>
        private Color _ColumnHeaderBorderRightColor = Color.FromArgb(148, 183, 241);
        private Image _ColumnHeaderBackgroudImage;
        private Color _ColumnHeaderBorderBottomColor = Color.FromArgb(100, 176, 243);
        private Image _RowHeaderBackgroundImage;
        private Color _RowHeaderForeColor = Color.White;
        /// <summary>
        /// Row number font used when measuring and drawing the index text; InitGridStyle replaces
        /// it with a 10.5 pt bold font.
        /// </summary>
        private Font _RowHeaderFont = new Font("宋体", 9, FontStyle.Regular, GraphicsUnit.Point);
        private Image _RowHeaderHighLightBackgroundImage;
        private Image _RowCellHighLightBackgroundImage;
        /// <summary>
        /// Gates only the header drawing in OnRowPostPaint; it does not change the grid's
        /// RowHeadersVisible.
        /// </summary>
        private bool _IsShowRowHead = true;
        #endregion
        #region Constructor
        public UDataGridView()
        {
            InitializeComponent();
            // The culture is checked once, at construction, so a later change of UI culture
            // neither adds nor removes the translation handler.
            if (!string.Equals(CultureInfo.CurrentUICulture.Name, "zh-CN", StringComparison.OrdinalIgnoreCase))
            {
                CellFormatting += CellFormattingWithMultiLanguage;
            }
            // Runs after InitializeComponent so its values win; for example, RowTemplate.Height
            // ends at 39, not the designer's 23.
            InitGridStyle();
        }
        #endregion

        #region Properties
        /// <summary>
        /// 设置控件列头背景图片
        /// </summary>
        [Description("设置控件列头背景图片")]
        [Category("Appearance")]
        public Image ColumnHeaderBackgroudImage
        {
            get
            {
                return _ColumnHeaderBackgroudImage;
            }
            set
            {
                // Leaves the field unchanged only when the new image already Equals the current
                // one; a null current value always takes the new value.
                if (_ColumnHeaderBackgroudImage == null || !_ColumnHeaderBackgroudImage.Equals(value))
                {
                    _ColumnHeaderBackgroudImage = value;
                }
            }
        }
        /// <summary>
        /// 设置控件列头右边框颜色
        /// </summary>
        [Category("Appearance")]
        [Description("设置控件列头右边框颜色")]
        public Color ColumnHeaderBorderRightColor
        {
            get { return this._ColumnHeaderBorderRightColor; }
            set
            {
                if (!this._ColumnHeaderBorderRightColor.Equals(value))
                {
                    this._ColumnHeaderBorderRightColor = value;
                }
            }
        }
        /// <summary>
        /// 设置控件列头下边框颜色
        /// </summary>
        [Description("设置控件列头下边框颜色")]
        [Category("Appearance")]
        public Color ColumnHeaderBorderBottomColor
        {
            get
            {
                return this._ColumnHeaderBorderBottomColor;
            }
            set
            {
                if (!this._ColumnHeaderBorderBottomColor.Equals(value))
                {
                    this._ColumnHeaderBorderBottomColor = value;
                }
            }
        }
        /// <summary>
        /// 设置控件行头背景图片
        /// </summary>
        [Category("Appearance")]
        [Description("设置控件行头背景图片")]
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
        /// <summary>
        /// 设置控件行头字体颜色
        /// </summary>
        [Description("设置控件行头字体颜色")]
        [Category("Appearance")]
        public Color RowHeaderForeColor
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
        /// <summary>
        /// 设置控件行头字体
        /// </summary>
        [Description("设置控件行头字体")]
        [Category("Appearance")]
        public Font RowHeaderFont
        {
            get
            {
                return _RowHeaderFont;
            }
            set
            {
                _RowHeaderFont = value;
            }
        }
        /// <summary>
        /// 设置控件行头高亮时背景图片
        /// </summary>
        [Category("Appearance")]
        [Description("设置控件行头高亮时背景图片")]
        public Image RowHeaderHighLightBackgroundImage
        {
            get
            {
                return _RowHeaderHighLightBackgroundImage;
            }
            set
            {
                _RowHeaderHighLightBackgroundImage = value;
            }
        }
        /// <summary>
        /// 设置控件行单元格高亮时背景图片
        /// </summary>
        [Description("设置控件行单元格高亮时背景图片")]
        [Category("Appearance")]
        public Image RowCellHighLightBackgroundImage
        {
            get
            {
                return _RowCellHighLightBackgroundImage;
            }
            set
            {
                _RowCellHighLightBackgroundImage = value;
            }
        }
        /// <summary>
        /// 设置控件行是否显示行头
        /// </summary>
        [Category("Appearance")]
        [Description("设置控件行是否显示行头")]
        public bool IsShowRowHead
        {
            get
            {
                return _IsShowRowHead;
            }
            set
            {
                _IsShowRowHead = value;
            }
        }
        #endregion
        #region Method
        protected override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            base.OnRowPrePaint(e);
            // Only selected rows are custom-painted; other rows keep the default painting and get
            // header decoration only in OnRowPostPaint.
            if ((e.State & DataGridViewElementStates.Selected) == DataGridViewElementStates.Selected)
            {
                int width = Columns.GetColumnsWidth(DataGridViewElementStates.Visible);
                // Spans the total width of all visible columns, starting just right of the row
                // header.
                Rectangle bgRect =
                    new Rectangle(
                        RowHeadersWidth,
                        e.RowBounds.Top,
                    width,
                    e.RowBounds.Height);
                // Keeps the text of the selected row in the normal foreground color, so only the
                // background image marks the selection.
                Rows[e.RowIndex].DefaultCellStyle.SelectionForeColor = DefaultCellStyle.ForeColor;

                Image bgRectBackImg = RowCellHighLightBackgroundImage;
                if (bgRectBackImg != null)
                {
                    ImageAttributes imgAttr = new ImageAttributes();
                    // TileFlipXY makes GDI+ sample mirrored copies at the image edges when it
                    // stretches the image, which keeps the stretched edges free of blending
                    // artifacts.
                    imgAttr.SetWrapMode(WrapMode.TileFlipXY);
                    e.Graphics.DrawImage(bgRectBackImg,
                        bgRect,
                        0,
                        0,
                        bgRectBackImg.Width,
                        bgRectBackImg.Height,
                        GraphicsUnit.Pixel,
                        imgAttr);
                    // Borders are painted after the image so the grid lines stay visible on top of
                    // it.
                    e.PaintCells(bgRect, DataGridViewPaintParts.Border);

                    Image headerBackGroundImage = RowHeaderHighLightBackgroundImage;
                    if (headerBackGroundImage != null)
                    {
                        e.Graphics.DrawImage(headerBackGroundImage,
                        new Rectangle(0,
                            e.RowBounds.Top,
                           RowHeadersWidth,
                            e.RowBounds.Height),
                        0,
                        0,
                        headerBackGroundImage.Width,
                        headerBackGroundImage.Height,
                        GraphicsUnit.Pixel,
                        imgAttr);
                    }

                    // Content goes last, over the image and borders, so cell text is not hidden by
                    // the background.
                    e.PaintCellsContent(bgRect);
                    var strIndex = Convert.ToString(e.RowIndex + 1);
                    var textSize = e.Graphics.MeasureString(strIndex, RowHeaderFont);
                    using (var brush = new SolidBrush(RowHeaderForeColor))
                    {
                        // Centers the number in the header; for example, header width 41 and text
                        // width 15 give x = (41 - 15) / 2 + 1 = 14, and row height 39 with text
                        // height 14 puts y at row top + 12.5.
                        e.Graphics.DrawString(strIndex,
                            RowHeaderFont,
                            brush,
                            ((float)(RowHeadersWidth - textSize.Width)) / 2 + 1,
                            e.RowBounds.Location.Y + ((float)e.RowBounds.Height - textSize.Height) / 2);
                    }
                    // A one-pixel white line across the top of the header cell separates it from
                    // the row above.
                    using (Pen p = new Pen(Color.White))
                    {
                        e.Graphics.DrawLine(
                            p,
                            e.RowBounds.Location.X,
                            e.RowBounds.Location.Y,
                            e.RowBounds.Location.X + RowHeadersWidth,
                            e.RowBounds.Location.Y);
                    }
                }
                // Set for every selected row whether or not a highlight image exists, so the
                // grid's own painting of that row is skipped in both cases.
                e.Handled = true;
            }
        }

        protected override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
            base.OnRowPostPaint(e);
            //重画行头背景，包括焦点行和非焦点行
            if (_IsShowRowHead)
            {
                // Rows above the first displayed scrolling row are skipped, so nothing is drawn
                // for rows scrolled out of view.
                if (e.RowIndex >= FirstDisplayedScrollingRowIndex)//过滤滚动条上去行
                {
                    string strRow = Convert.ToString(e.RowIndex + 1);
                    var textSize = e.Graphics.MeasureString(strRow, RowHeaderFont);
                    var headerRectangle = GetCellDisplayRectangle(0, e.RowIndex, false);
                    Image headerBackGroundImage = RowHeaderBackgroundImage;
                    // Without a header image, neither the background nor the row number is drawn
                    // for non-current rows.
                    if (headerBackGroundImage != null)
                    {
                        ImageAttributes imgAttr = new ImageAttributes();
                        imgAttr.SetWrapMode(WrapMode.TileFlipXY);
                        e.Graphics.DrawImage(headerBackGroundImage,
                            new Rectangle(e.RowBounds.Location.X, e.RowBounds.Location.Y, RowHeadersWidth, e.RowBounds.Height),
                            0,
                            0,
                            headerBackGroundImage.Width,
                            headerBackGroundImage.Height,
                            GraphicsUnit.Pixel,
                            imgAttr);
                        using (var brush = new SolidBrush(RowHeaderForeColor))
                        {
                            e.Graphics.DrawString(strRow,
                                RowHeaderFont,
                                brush,
                                ((float)(RowHeadersWidth - textSize.Width)) / 2 + 1,
                                e.RowBounds.Location.Y + ((float)e.RowBounds.Height - textSize.Height) / 2);
                        }
                        using (Pen p = new Pen(Color.White))
                        {
                            e.Graphics.DrawLine(
                                p,
                                e.RowBounds.Location.X,
                                e.RowBounds.Location.Y,
                                e.RowBounds.Location.X + RowHeadersWidth,
                                e.RowBounds.Location.Y);
                        }
                    }
                }
                //如果该行是焦点行，那么该行行头重画背景
                {
                    // CurrentCellAddress.Y is -1 when there is no current cell, so then no row
                    // gets the highlight.
                    Point p = CurrentCellAddress;
                    if (p.Y == e.RowIndex)
                    {
                        Rectangle bgRect = new Rectangle(
                        0,
                        e.RowBounds.Top,
                        RowHeadersWidth,
                        e.RowBounds.Height);
                        Image headerBackGroundImage = RowHeaderHighLightBackgroundImage;
                        if (headerBackGroundImage != null)
                        {
                            ImageAttributes imgAttr = new ImageAttributes();
                            imgAttr.SetWrapMode(WrapMode.TileFlipXY);
                            // Drawn after the normal header background above, so the highlight
                            // image covers it for the current row.
                            e.Graphics.DrawImage(headerBackGroundImage,
                                bgRect,
                                0,
                                0,
                                headerBackGroundImage.Width,
                                headerBackGroundImage.Height,
                                GraphicsUnit.Pixel,
                                imgAttr);
                            var strIndex = Convert.ToString(e.RowIndex + 1);
                            var textSize = e.Graphics.MeasureString(strIndex, RowHeaderFont);
                            using (var brush = new SolidBrush(RowHeaderForeColor))
                            {
                                e.Graphics.DrawString(strIndex,
                                    RowHeaderFont,
                                    brush,
                                    ((float)(RowHeadersWidth - textSize.Width)) / 2 + 1,
                                    e.RowBounds.Location.Y + ((float)e.RowBounds.Height - textSize.Height) / 2);
                            }
                            using (Pen pn = new Pen(Color.White))
                            {
                                e.Graphics.DrawLine(
                                    pn,
                                    e.RowBounds.Location.X,
                                    e.RowBounds.Location.Y,
                                    e.RowBounds.Location.X + RowHeadersWidth,
                                    e.RowBounds.Location.Y);
                            }
                        }
                    }
                    if ((e.State & DataGridViewElementStates.Selected) != DataGridViewElementStates.Selected)
                    {
                        var headerCellStyle = RowHeadersDefaultCellStyle.ForeColor;
                    }
                    else
                    {
                        var headerCellStyle = RowHeadersDefaultCellStyle.SelectionForeColor;
                    }

                }
            }
        }
        protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            base.OnCellPainting(e);
            Image backGroundImage = null;
            // RowIndex -1 is the column header row; within it, ColumnIndex -1 is the top-left
            // corner cell, which takes the row header image instead.
            if (e.RowIndex == -1)
            {
                backGroundImage = ColumnHeaderBackgroudImage;
                if (e.ColumnIndex == -1)
                {
                    backGroundImage = RowHeaderBackgroundImage;
                }
                if (backGroundImage != null)
                {
                    ImageAttributes imgAttr = new ImageAttributes();
                    imgAttr.SetWrapMode(WrapMode.TileFlipXY);
                    e.Graphics.DrawImage(backGroundImage,
                        e.CellBounds,
                        0,
                        0,
                        backGroundImage.Width,
                        backGroundImage.Height,
                        GraphicsUnit.Pixel,
                        imgAttr);

                    // The image is drawn first, then the header text, then the borders.
                    e.PaintContent(e.CellBounds);
                    // DrawBorder takes left, top, right and bottom in that order: the last column
                    // gets only a solid bottom line, and every other header gets solid right and
                    // bottom lines. With no columns, Count - 1 is -1, so the corner cell takes
                    // this branch.
                    if (e.ColumnIndex == Columns.Count - 1)
                    {
                        ControlPaint.DrawBorder(e.Graphics,
                            e.CellBounds,
                            ColumnHeaderBorderRightColor, 0, ButtonBorderStyle.None,
                            ColumnHeaderBorderBottomColor, 0, ButtonBorderStyle.None,
                            ColumnHeaderBorderRightColor, 1, ButtonBorderStyle.None,
                            ColumnHeaderBorderBottomColor, 1, ButtonBorderStyle.Solid);
                    }
                    else
                    {
                        ControlPaint.DrawBorder(e.Graphics,
                           e.CellBounds,
                           ColumnHeaderBorderRightColor, 0, ButtonBorderStyle.None,
                           ColumnHeaderBorderBottomColor, 0, ButtonBorderStyle.None,
                           ColumnHeaderBorderRightColor, 1, ButtonBorderStyle.Solid,
                           ColumnHeaderBorderBottomColor, 1, ButtonBorderStyle.Solid);
                    }
                }
                // Header cells are marked handled even when no image is set, so default header
                // painting never runs; data cells fall through to normal painting.
                e.Handled = true;
            }
        }
        protected override void OnCellEnter(DataGridViewCellEventArgs e)
        {
            base.OnCellEnter(e);
            // Reading Cell.Style gives the cell its own style object, and the colors set here stay
            // on that cell after focus leaves it.
            var style = Rows[e.RowIndex].Cells[e.ColumnIndex].Style;
            // Even row indexes use DefaultCellStyle and odd ones AlternatingRowsDefaultCellStyle,
            // the same split the grid uses for alternating rows, so the entered cell looks
            // unselected.
            if (e.RowIndex % 2 == 0)
            {
                style.SelectionForeColor = DefaultCellStyle.ForeColor;
                style.SelectionBackColor = DefaultCellStyle.BackColor;
            }
            else
            {
                style.SelectionForeColor = AlternatingRowsDefaultCellStyle.ForeColor;
                style.SelectionBackColor = AlternatingRowsDefaultCellStyle.BackColor;
            }

        }
        private void CellFormattingWithMultiLanguage(object sender, DataGridViewCellFormattingEventArgs e)
        {
            // Translates only when the column Tag's text is exactly "true" (case-sensitive) and
            // the value is non-null; only the displayed value changes, not the bound data.
            if (Columns[e.ColumnIndex].Tag != null && Columns[e.ColumnIndex].Tag.ToString() == "true" && e.Value != null)
            {
                e.Value = DatabaseResourceHelper.GetString(e.Value.ToString());
            }
        }
        /// <summary>
        /// ApplyStyle copies only the properties set on the given style, so designer values such as
        /// the header selection colors and wrap mode survive while the font and colors are
        /// replaced.
        /// </summary>
        protected void InitGridStyle()
        {

            #region ---初始化列头部分样式---
            // Row height and header height are fixed here; InitializeComponent disables user
            // resizing of both header sizes.
            this.RowTemplate.Height = 39;
            this.ColumnHeadersHeight = 24;
            var ColumnHeaderStyle = new DataGridViewCellStyle();
            ColumnHeaderStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;//列头、行头内容对齐
            ColumnHeaderStyle.Font = new Font("宋体", 9F, FontStyle.Regular, GraphicsUnit.Point);
            ColumnHeaderStyle.ForeColor = Color.FromArgb(33, 108, 175);//设置列头、行头字体颜色
            ColumnHeaderStyle.BackColor = Color.White;
            ColumnHeadersDefaultCellStyle.ApplyStyle(ColumnHeaderStyle);
            var rowStyle = new DataGridViewCellStyle();
            rowStyle.Font = new Font("宋体", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            rowStyle.ForeColor = Color.FromArgb(96, 95, 95);//行默认字体颜色            
            rowStyle.BackColor = Color.White;
            this.DefaultCellStyle.ApplyStyle(rowStyle);

            this.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;//不允许改变行头宽度
            this.CellBorderStyle = DataGridViewCellBorderStyle.Single;//设置控件线样式
            this.GridColor = Color.FromArgb(210, 224, 235);//设置网格颜色
            this.BorderStyle = BorderStyle.None;
            // Resource images feed the painting overrides: cell highlight for selected rows, the
            // header strip, and the normal and current-row number backgrounds.
            this.RowCellHighLightBackgroundImage = Resources.tableData_bg_h;
            this.ColumnHeaderBackgroudImage = Resources.tableHead_bg;
            this.RowHeaderBackgroundImage = null;
            this.RowHeaderHighLightBackgroundImage = null;
            this.RowHeaderBackgroundImage = Resources.tableNum_bg;
            this.RowHeaderHighLightBackgroundImage = Resources.tableNum_bg_h;
            this.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            this.RowHeaderForeColor = Color.White;
            this.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            #endregion
        }
        private Image getImage(string ImageName)
        {
            DirectoryInfo strPathTemp = new DirectoryInfo(Application.StartupPath);
            // Resolves against the parent of the startup folder; for example, startup path
            // D:\App\bin and name a.png give D:\App\Images\a.png. The Bitmap constructor throws if
            // the file cannot be loaded.
            string strImagePath = strPathTemp.Parent.FullName + "\\Images\\" + ImageName;
            Image image = new Bitmap(strImagePath);
            return image;
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer defaults: editing only by code, single selection of full rows, WhiteSmoke
        /// alternating rows; InitGridStyle later overrides the height, fonts and header colors.
        /// </summary>
        private void InitializeComponent()
        {
            DataGridViewCellStyle alternatingStyle = new DataGridViewCellStyle();
            DataGridViewCellStyle headerStyle = new DataGridViewCellStyle();
            ((ISupportInitialize)this).BeginInit();
            this.SuspendLayout();
            // 
            // UDataGridView
            // 
            this.AllowUserToOrderColumns = true;
            this.AllowUserToResizeRows = false;
            alternatingStyle.BackColor = Color.WhiteSmoke;
            this.AlternatingRowsDefaultCellStyle = alternatingStyle;
            this.BackgroundColor = Color.White;
            headerStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            headerStyle.BackColor = SystemColors.Control;
            headerStyle.Font = new Font("宋体", 9F, FontStyle.Bold);
            headerStyle.ForeColor = SystemColors.WindowText;
            headerStyle.SelectionBackColor = SystemColors.Highlight;
            headerStyle.SelectionForeColor = SystemColors.HighlightText;
            headerStyle.WrapMode = DataGridViewTriState.False;
            this.ColumnHeadersDefaultCellStyle = headerStyle;
            this.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.EditMode = DataGridViewEditMode.EditProgrammatically;
            this.MultiSelect = false;
            this.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.RowTemplate.Height = 23;
            this.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            ((ISupportInitialize)this).EndInit();
            this.ResumeLayout(false);
        }
    }
}
