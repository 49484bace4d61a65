/*
 * Renders a barcode layout element as an image. It creates a blank canvas of the element's Width
 * and Height, asks BarCodeManager for the barcode image of the element's Text and Type, and draws
 * that image centred on the canvas.
 */
using System;
using System.Drawing;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class BarCodeLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        private BarCodeLayoutElement barcodeLayoutElement;

        public BarCodeLayoutElementImageBuilder(BarCodeLayoutElement barcodeLayoutElement)
        {
            this.barcodeLayoutElement = barcodeLayoutElement;
        }

        /// <summary>
        /// 用条码元素生成图片
        /// </summary>
        /// <returns>img</returns>
        public override Image GetImage()
        {
            // The canvas is created outside the try block, so every path returns an image of the
            // element's size, including the null-barcode path and the exception path.
            Image img = CreateImage(barcodeLayoutElement.Width, barcodeLayoutElement.Height);
            try
            {
                Graphics graphic = Graphics.FromImage(img);


                Image barcodeImg = BarCodeManager.Instance.GetCodeImage(barcodeLayoutElement.Text, barcodeLayoutElement.Type);

                if (barcodeImg == null)
                {
                    return img;
                }

                // Integer division centres the barcode: an element width of 301 and a barcode
                // width of 200 give x = 50. A barcode larger than the element gives a negative
                // offset, and its edges are clipped.
                int x = (barcodeLayoutElement.Width - barcodeImg.Width) / 2;
                int y = (barcodeLayoutElement.Height - barcodeImg.Height) / 2;
                int w = barcodeImg.Width;
                int h = barcodeImg.Height;

                graphic.DrawImage(barcodeImg, x, y, w, h);
                return img;
            }
            catch (Exception e)
            {
                // The exception is only logged, and the caller gets the canvas as far as it was
                // drawn.
                Logger.WriteLine(e.Message);
                return img;
            }
        }
    }
}
