/*
 * Static GDI+ helpers that share no state. CreateDisabledImage draws a grey, semi-transparent copy
 * of an image through a colour matrix built by multiplying two 5×5 matrices. Image_FillRect paints
 * a source bitmap into a target bitmap in one of four modes. GetRoundedRectPath builds a closed
 * path with four quarter-circle corners.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace UFIDA.Retail.Components
{
    public static class ImageHelper
    {
        /// <summary>
        /// Returns a new bitmap of the same size that the caller owns. The input image is only
        /// read.
        /// </summary>
        public static Image CreateDisabledImage(Image normalImage)
        {
            ImageAttributes imgAttributes = new ImageAttributes();
            // Clears any transparency colour key so that only the colour matrix changes the
            // pixels.
            imgAttributes.ClearColorKey();
            imgAttributes.SetColorMatrix(DisabledImageColorMatrix);

            Size imgSize = normalImage.Size;
            Bitmap disabledImage = new Bitmap(imgSize.Width, imgSize.Height);

            Graphics g = Graphics.FromImage(disabledImage);
            g.DrawImage(normalImage,
               new Rectangle(0, 0, imgSize.Width, imgSize.Height),
               0, 0, imgSize.Width, imgSize.Height,
               GraphicsUnit.Pixel, imgAttributes);
            g.Dispose();

            return disabledImage;
        }
        /// <summary>
        /// A new matrix is built on every access. The product sets every output colour channel to
        /// 0.2125·R + 0.2577·G + 0.0361·B + 0.38 and alpha to 0.7·A. Example: opaque white gives
        /// grey 0.8863 at alpha 0.7, and opaque black gives grey 0.38 at alpha 0.7.
        /// </summary>
        private static ColorMatrix DisabledImageColorMatrix
        {
            get
            {
                return MultiplyColorMatrix(new float[][]{
      new float[]{1f,0,0,0,0},
      new float[]{0,1f,0,0,0},
      new float[]{0,0,1f,0,0},
      new float[]{0,0,0,0.7f,0},
      new float[]{0,0,0,0,0}},
      new float[][]{
      new float[]{0.2125f,0.2125f,0.2125f,0,0},
      new float[]{0.2577f,0.2577f,0.2577f,0,0},
      new float[]{0.0361f,0.0361f,0.0361f,0,0},
      new float[]{0,0,0,1f,0},
      new float[]{0.38f,0.38f,0.38f,0,1f}});
            }
        }

        /// <summary>
        /// Computes result[i][j] = Σk matrix2[i][k]·matrix1[k][j], which is matrix2 × matrix1 in
        /// row-by-column terms. Column j of matrix1 is copied once into a buffer before the inner
        /// loop. With the diagonal first matrix used above, this scales column 3 of the second
        /// matrix by 0.7 and zeroes column 4.
        /// </summary>
        private static ColorMatrix MultiplyColorMatrix(float[][] matrix1, float[][] matrix2)
        {
            int size = 5;
            float[][] result = new float[size][];
            for (int i = 0; i < size; i++)
            {
                result[i] = new float[size];
            }

            float[] column = new float[5];
            for (int j = 0; j < size; j++)
            {
                for (int k = 0; k < size; k++)
                {
                    column[k] = matrix1[k][j];
                }
                for (int i = 0; i < size; i++)
                {
                    float[] row = matrix2[i];
                    float r = 0.0f;
                    for (int k = 0; k < size; k++)
                    {
                        r += row[k] * column[k];
                    }
                    result[i][j] = r;
                }
            }
            return new ColorMatrix(result);
        }
        /// <summary>
        /// 将图像铺满控件函数。一般用于铺标题栏的背景图片，但可做为图像处理的通用函数。
        /// </summary>
        /// <param name="SourceBmp">要铺的源图像</param>
        /// <param name="TargetBmp">用源图象要铺满的目标图像。</param>
        /// <param name="_FillMode">填充方式。</param>
        public static void Image_FillRect(System.Drawing.Bitmap SourceBmp, System.Drawing.Bitmap TargetBmp, UFIDA.Retail.Components.FillMode _FillMode)
        {
            // Draws into TargetBmp in place. A FillMode value without a case returns without
            // drawing anything.
            switch (_FillMode)
            {
                case FillMode.Title:
                    System.Drawing.TextureBrush Tbrush = null;

                    try
                    {
                        // Title mode tiles the source from the target's origin. The filled
                        // rectangle is one pixel smaller in each direction, so the last row and
                        // column are not painted.
                        Tbrush = new System.Drawing.TextureBrush(SourceBmp);
                        Tbrush.WrapMode = System.Drawing.Drawing2D.WrapMode.Tile;
                        using (System.Drawing.Graphics img_grap = System.Drawing.Graphics.FromImage(TargetBmp))
                        {
                            img_grap.FillRectangle(Tbrush, new System.Drawing.Rectangle(0, 0, (TargetBmp.Width - 1), (TargetBmp.Height - 1)));
                        }
                    }
                    finally
                    {
                        if(Tbrush!= null)
                        Tbrush.Dispose();
                    }
                    
                    break;
                case FillMode.Center:
                    using (System.Drawing.Graphics img_grap = System.Drawing.Graphics.FromImage(TargetBmp))
                    {
                        int nestPosX, nestPosY;
                        // Centres the source at its original size. Example: a target 100 wide and
                        // a source 40 wide give x = 30. When the source is larger, the offset is
                        // negative and the source is cropped about equally on both sides.
                        nestPosX = (TargetBmp.Width - SourceBmp.Width) / 2;
                        nestPosY = (TargetBmp.Height - SourceBmp.Height) / 2;
                        img_grap.DrawImage(SourceBmp, new System.Drawing.Rectangle(nestPosX, nestPosY, SourceBmp.Width, SourceBmp.Height), new System.Drawing.Rectangle(0, 0, SourceBmp.Width, SourceBmp.Height), System.Drawing.GraphicsUnit.Pixel);
                    }
                    break;
                case FillMode.Struk:
                    using (System.Drawing.Graphics img_grap = System.Drawing.Graphics.FromImage(TargetBmp))
                    {
                        // Struk mode stretches the source to the full target size without keeping
                        // the aspect ratio.
                        img_grap.DrawImage(SourceBmp, new System.Drawing.Rectangle(0, 0, TargetBmp.Width, TargetBmp.Height), new System.Drawing.Rectangle(0, 0, SourceBmp.Width, SourceBmp.Height), System.Drawing.GraphicsUnit.Pixel);
                    }
                    break;
                case FillMode.Zoom:
                    // Zoom mode shrinks the image to fit but never enlarges it. Example: a 400×100
                    // source in a 200×200 target is scaled by 0.5 to 200×50, which already fits
                    // the height, and is drawn at y = 75. The height check uses the already scaled
                    // height.
                    double zoomPercet = 0.0;
                    double destWidth, destHeight;
                    destWidth = SourceBmp.Width;
                    destHeight = SourceBmp.Height;
                    if (destWidth > TargetBmp.Width)
                    {
                        zoomPercet = (double)TargetBmp.Width / SourceBmp.Width;
                        destWidth *= zoomPercet;
                        destHeight *= zoomPercet;
                    }
                    if (destHeight > TargetBmp.Height)
                    {
                        zoomPercet = TargetBmp.Height / destHeight;
                        destWidth *= zoomPercet;
                        destHeight *= zoomPercet;
                    }
                    // The source is scaled into a temporary bitmap, and that bitmap is then copied
                    // centred into the target. Sizes are truncated to whole pixels.
                    using (System.Drawing.Bitmap tempBmp = new System.Drawing.Bitmap((int)destWidth, (int)destHeight))
                    {
                        using (System.Drawing.Graphics grap = System.Drawing.Graphics.FromImage(tempBmp))
                        {
                            grap.DrawImage(SourceBmp, new System.Drawing.Rectangle(0, 0, (int)destWidth, (int)destHeight), new System.Drawing.Rectangle(0, 0, SourceBmp.Width, SourceBmp.Height), System.Drawing.GraphicsUnit.Pixel);
                            using (System.Drawing.Graphics img_grap = System.Drawing.Graphics.FromImage(TargetBmp))
                            {
                                int nestPosX, nestPosY;
                                nestPosX = (TargetBmp.Width - (int)destWidth) / 2;
                                nestPosY = (TargetBmp.Height - (int)destHeight) / 2;
                                img_grap.DrawImage(tempBmp, new System.Drawing.Rectangle(nestPosX, nestPosY, (int)destWidth, (int)destHeight), new System.Drawing.Rectangle(0, 0, (int)destWidth, (int)destHeight), System.Drawing.GraphicsUnit.Pixel);
                            }
                        }
                    }

                    break;

                default:
                    return;
            }
        }
        /// <summary>
        /// 获取圆角矩形的绘图路径
        /// </summary>
        /// <param name="rect">矩形区域</param>
        /// <param name="radius">角弧度</param>
        /// <returns></returns>
        public static GraphicsPath GetRoundedRectPath(Rectangle rect, int radius)
        {
            // A square with side 2·radius is moved to each corner in turn. The arcs are added
            // clockwise from the top left, starting at 180°, and CloseFigure joins the last arc
            // back to the first. The caller owns and disposes the returned path.
            int diameter = 2 * radius;
            //左上角
            Rectangle arc = new Rectangle(rect.Location, new Size(diameter, diameter));
            GraphicsPath path = new GraphicsPath();

            #region 绘制路径
            //左上角
            path.AddArc(arc, 180, 90);
            //绘制右上角
            arc.X = rect.Right - diameter;
            path.AddArc(arc, 270, 90);

            //绘制右下角

            arc.Y = rect.Bottom - diameter;
            path.AddArc(arc, 0, 90);

            //绘制左下角

            arc.X = rect.Left;
            path.AddArc(arc, 90, 90);
            //闭合曲线

            path.CloseFigure();
            #endregion

            return path;
        }
    }
}
