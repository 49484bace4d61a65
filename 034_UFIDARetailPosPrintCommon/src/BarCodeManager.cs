/*
 * Turns text into a Code128-family barcode bitmap through ZXing. Bar height and horizontal stretch
 * are set on a single shared instance and apply to every caller. GetCodeImage maps the requested
 * encoding onto ZXing's Code128 options and renders the image. It then widens the result if
 * Magnify is above 1.
 */
using System.Drawing;
using ZXing;
using ZXing.OneD;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// 条码图片：Code128 的 A、B、C 字符集或 EAN128，由 ZXing 编码和绘制
    /// </summary>
    public class BarCodeManager
    {
        /// <summary>
        /// Created lazily on first access. Height and Magnify set through it apply to every later
        /// image.
        /// </summary>
        static BarCodeManager _instance;
        public static BarCodeManager Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new BarCodeManager();
                }
                return _instance;
            }
        }

        /// <summary>
        /// Passed to ZXing as the image height in pixels.
        /// </summary>
        uint m_Height = 40;
        public uint Height
        {
            get { return m_Height; }
            set { m_Height = value; }
        }

        /// <summary>
        /// Horizontal scale factor; 0 and 1 both leave the rendered width unchanged.
        /// </summary>
        private byte m_Magnify = 1;
        public byte Magnify
        {
            get { return m_Magnify; }
            set { m_Magnify = value; }
        }

        /// <summary>
        /// Null for empty text; text the code set can't hold throws.
        /// </summary>
        public Bitmap GetCodeImage(string text, BarCodeEncode type)
        {
            if (string.IsNullOrEmpty(text))
            {
                return null;
            }
            Code128EncodingOptions options = new Code128EncodingOptions();
            options.Height = (int)Height;
            options.Margin = 0;
            // False lets ZXing draw the encoded text beneath the bars.
            options.PureBarcode = false;
            switch (type)
            {
                case BarCodeEncode.Code128A:
                    options.ForceCodeset = Code128EncodingOptions.Codesets.A;
                    break;
                case BarCodeEncode.Code128C:
                    options.ForceCodeset = Code128EncodingOptions.Codesets.C;
                    break;
                // No codeset is forced here. ZXing chooses the codesets itself and starts the
                // symbol with FNC1 for GS1 data.
                case BarCodeEncode.EAN128:
                    options.GS1Format = true;
                    break;
                // Code128B and any other value fall through to codeset B.
                default:
                    options.ForceCodeset = Code128EncodingOptions.Codesets.B;
                    break;
            }
            BarcodeWriter writer = new BarcodeWriter();
            writer.Format = BarcodeFormat.CODE_128;
            writer.Options = options;
            Bitmap image = writer.Write(text);
            if (Magnify > 1)
            {
                // Only the width is scaled: a 120-pixel-wide image with Magnify 3 becomes 360
                // pixels wide at the same height.
                image = new Bitmap(image, image.Width * Magnify, image.Height);
            }
            return image;
        }
    }
}
