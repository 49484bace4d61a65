// ReSharper disable once CheckNamespace
namespace UFIDA.Retail.ControlPanel
{
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Draws a highlight frame around a row of a LoginPage and removes it again. The frame is a
    /// PictureBox found by its Name, so no reference to it is kept between calls.
    /// </summary>
    internal class LightBound
    {
        private static readonly string Name = "SelectRowOutBound";
        public static void Create(LoginPage form, List<RowBaseUserControl> rows, RowBaseUserControl row)
        {
            // Passing false limits Find to the form's direct children, which is where Create adds
            // the frame.
            Control[] rowBorderPictures = form.Controls.Find(Name, false);
            if (rowBorderPictures.Length > 0)
            {
                Point origin = RowLocation.GetRowLocation(row.State);
                // A frame already at the row's Y means the row is highlighted, so nothing is
                // redrawn; only Y is compared, and X is ignored.
                if (origin.Y.Equals(rowBorderPictures[0].Location.Y)) return;
            }
            // Old frames are dropped and every other row is reset before the new frame is added,
            // so after Create returns only the new frame carries this name.
            Remove(form, rows, row);
            PictureBox rowBorderPicture = new PictureBox();
            rowBorderPicture.BackColor = Color.Transparent;
            rowBorderPicture.Name = Name;
            rowBorderPicture.Size = new Size(EveryRowData.MouseEnterRowSize.Width, EveryRowData.MouseEnterRowSize.Height);
            // Top and Bottom rows get their end-piece images; Middle and any other value fall back
            // to the middle image.
            switch (row.DockStopStyle)
            {
                case RowDockStopStyle.Top:
                    rowBorderPicture.Image = EveryRowImage.RowBackground.Intput_Top_Hight;
                    break;
                case RowDockStopStyle.Bottom:
                    rowBorderPicture.Image = EveryRowImage.RowBackground.Intput_Bottom_Hight;
                    break;
                case RowDockStopStyle.Middle:
                    rowBorderPicture.Image = EveryRowImage.RowBackground.Intput_Mid_Hight;
                    break;
                default:
                    rowBorderPicture.Image = EveryRowImage.RowBackground.Intput_Mid_Hight;
                    break;
            }
            Rectangle bareRoundBorder = new Rectangle(0, 0, EveryRowData.MouseEnterRowSize.Width, EveryRowData.MouseEnterRowSize.Height);
            // This inner rectangle starts 2 pixels in and is cut out of the frame's region, so
            // only a border ring of the image stays visible.
            Rectangle bareRoundMiddle = new Rectangle(2, 2, EveryRowData.StandardRowSize.Width - 2,
                EveryRowData.StandardRowSize.MiddleRowHeight - 2); // 挖空界面显示
            switch (row.DockStopStyle)
            {
                // 挖空
                case RowDockStopStyle.Top:
                    // Top and Bottom frames round their outer corners with radius 5, while middle
                    // frames use the helper's default rounding.
                    RegionRegularBareMiddleRectangleHelper.CreateRegionAndCutControl(rowBorderPicture, bareRoundBorder,
                        bareRoundMiddle, 5, RoundStyle.Top);
                    break;
                case RowDockStopStyle.Bottom:
                    RegionRegularBareMiddleRectangleHelper.CreateRegionAndCutControl(rowBorderPicture, bareRoundBorder,
                        bareRoundMiddle, 5, RoundStyle.Bottom);
                    break;
                case RowDockStopStyle.Middle:
                    RegionRegularBareMiddleRectangleHelper.CreateRegionAndCutControl(rowBorderPicture, bareRoundBorder,
                        bareRoundMiddle);
                    break;
                default:
                    RegionRegularBareMiddleRectangleHelper.CreateRegionAndCutControl(rowBorderPicture, bareRoundBorder,
                        bareRoundMiddle);
                    break;
            }

            // The frame is centred on the row by shifting it half the size difference; for
            // example, a frame 20 pixels wider and 10 taller than the row is placed 10 to the left
            // of and 5 above the row's position.
            Point location = RowLocation.GetRowLocation(row.State);
            // 编辑框显示
            rowBorderPicture.Location = new Point(
                location.X - (EveryRowData.MouseEnterRowSize.Width - row.Size.Width) / 2,
                location.Y - (EveryRowData.MouseEnterRowSize.Height - row.Size.Height) / 2);
            // The image is stretched to the frame's size set above.
            rowBorderPicture.SizeMode = PictureBoxSizeMode.StretchImage;
            rowBorderPicture.TabIndex = 0;
            rowBorderPicture.TabStop = false;
            rowBorderPicture.Visible = true;
            form.Controls.Add(rowBorderPicture);
            // The frame goes above the other controls and the row above the frame: under Mono a
            // control's Region clips only its painting, not its window, so a frame on top would
            // hide the row through its cut-out middle and take the row's clicks.
            rowBorderPicture.BringToFront();
            row.BringToFront();
            row.RowLogoHight();
        }

        /// <summary>
        /// Removes every frame and reloads the style of each row except the given one, which keeps
        /// its current look.
        /// </summary>
        public static void Remove(LoginPage form, List<RowBaseUserControl> rows, RowBaseUserControl row)
        {
            Control[] rowBorderPictures = form.Controls.Find(Name, false);
            foreach (Control rowBorderPicture in rowBorderPictures)
            {
                form.Controls.Remove(rowBorderPicture);
            }
            foreach (RowBaseUserControl r in rows)
            {
                if (r != row) r.LoadRowStyle();
            }
        }

        /// <summary>
        /// Removes only the frames and leaves every row's style as it is.
        /// </summary>
        public static void Remove(LoginPage form)
        {
            Control[] rowBorderPictures = form.Controls.Find(Name, false);
            foreach (Control rowBorderPicture in rowBorderPictures)
            {
                form.Controls.Remove(rowBorderPicture);
            }
        }
    }
}
