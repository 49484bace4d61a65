/*
 * Renders a QR code element. The element's Text goes to QRCodeManager for a code image. That image
 * is centred on a blank canvas of the element's size, and it is first shrunk through ZoomPicture
 * when it is wider or taller than the element. Exceptions raised while drawing are logged, and the
 * canvas is returned, possibly still blank.
 */
using System;
using System.Drawing.Text;
using System.Drawing;
using UFIDA.Retail.PosPrint.Interfaces;
using System.Drawing.Imaging;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class QRCodeLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        private QRCodeLayoutElement qrcodeLayoutElement;

        public QRCodeLayoutElementImageBuilder(QRCodeLayoutElement qrcodeLayoutElement)
        {
            this.qrcodeLayoutElement = qrcodeLayoutElement;
        }

        public override Image GetImage()
        {

            Image image = CreateImage(qrcodeLayoutElement.Width, qrcodeLayoutElement.Height);


            try
            {

                Graphics graphics = Graphics.FromImage(image);

                Image codeImage = QRCodeManager.Instance.GetCodeImage(qrcodeLayoutElement.Text);

                // With no code image the result is null, not the blank canvas that the image
                // element builder returns.
                if (codeImage == null)
                {
                    return null;
                }

                // These offsets are computed from the unscaled code size and clamped to 0. They
                // are still used after zooming.
                int x = (qrcodeLayoutElement.Width - codeImage.Width) / 2;
                int y = (qrcodeLayoutElement.Height - codeImage.Height) / 2;

                x = x < 0 ? 0 : x;
                y = y < 0 ? 0 : y;
                // ZoomPicture returns a bitmap of exactly the element's size, so after zooming the
                // drawn image fills the element from the offsets above. If ZoomPicture returns
                // null, reading its Width throws and the catch below returns the canvas.
                if (codeImage.Width > qrcodeLayoutElement.Width
                    || codeImage.Height > qrcodeLayoutElement.Height)
                {
                    codeImage = ZoomPicture(codeImage, qrcodeLayoutElement.Width, qrcodeLayoutElement.Height);
                }

                int newWidth = codeImage.Width;
                int newHeight = codeImage.Height;
                graphics.DrawImage(codeImage,x,y,newWidth, newHeight);

                return image;
            }
            catch (Exception e)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(e.Message);
                return image;
            }
        }

        /// <summary>
        /// Fits SourceImage inside a TargetWidth by TargetHeight white bitmap. Aspect ratio is
        /// kept, integer division truncates, and the result is centred. SourceImage is disposed on
        /// success, so callers must not use it afterwards. Any exception gives null.
        /// </summary>
        public Image ZoomPicture(Image SourceImage, int TargetWidth, int TargetHeight)
        {
            try
            {

                ImageFormat imgType = SourceImage.RawFormat;//原始图片的格式

                int TemP_TargetWidth;//缩略图的宽度
                int TemP_TargetHeight;//缩略图的高度

                Bitmap SyntheticImage = new Bitmap(TargetWidth, TargetHeight);

                Graphics g = Graphics.FromImage(SyntheticImage);

                g.Clear(Color.White);

                // Only the width is too large, so the width is fitted. A 200x100 source in 100x100
                // becomes 100x50, drawn at (0,25).
                if (SourceImage.Width > TargetWidth && SourceImage.Height <= TargetHeight)
                {
                    TemP_TargetWidth = TargetWidth;
                    TemP_TargetHeight = TemP_TargetWidth * SourceImage.Height / SourceImage.Width;
                }
                else if (SourceImage.Width <= TargetWidth && SourceImage.Height > TargetHeight)
                {
                    TemP_TargetHeight = TargetHeight;
                    TemP_TargetWidth = TemP_TargetHeight * SourceImage.Width / SourceImage.Height;
                }
                else if (SourceImage.Width <= TargetWidth && SourceImage.Height <= TargetHeight)
                {
                    TemP_TargetHeight = SourceImage.Height;
                    TemP_TargetWidth = SourceImage.Width;
                }
                else
                {
                    // Both sides are too large, so the width is fitted first, and the height is
                    // fitted instead if it still overflows. A 300x200 source in 100x100 first gets
                    // height 100*200/300 = 66, which fits, so it is drawn at (0,17).
                    TemP_TargetWidth = TargetWidth;
                    TemP_TargetHeight = TemP_TargetWidth * SourceImage.Height / SourceImage.Width;

                    if (TemP_TargetHeight > TargetHeight)
                    {
                        TemP_TargetHeight = TargetHeight;
                        TemP_TargetWidth = TemP_TargetHeight * SourceImage.Width / SourceImage.Height;
                    }
                }

                g.DrawImage(SourceImage, (TargetWidth - TemP_TargetWidth) / 2, (TargetHeight - TemP_TargetHeight) / 2, TemP_TargetWidth, TemP_TargetHeight);
                // The caller's image is disposed here. QRCodeLayoutElementImageBuilder replaces
                // its reference with the returned bitmap.
                SourceImage.Dispose();
                return SyntheticImage;
            }
            catch (Exception)
            {
            }
            return null;

        }
    }
}
