// Stand-in for the ThoughtWorks QR code library (ThoughtWorks.QRCode): the hand-over to QRCoder,
// which encodes the text and draws the code. Written for the program's callers; not the vendor's
// code.
using System.Drawing;
using System.Text;
using QRCoder;

namespace ThoughtWorks.QRCode
{
    internal static class QRCoderBridge
    {
        /// <summary>
        /// The code as a bitmap of scale pixels a module, without a quiet zone; version 0 takes the
        /// smallest version that holds the text, a fixed version throws when the text does not fit.
        /// </summary>
        public static Bitmap Draw(string text, Encoding encoding, QRCodeGenerator.ECCLevel level, int version, int scale, Color dark, Color light)
        {
            using (QRCodeGenerator generator = new QRCodeGenerator())
            using (QRCodeData data = generator.CreateQrCode(text, level, encoding is UTF8Encoding, false, QRCodeGenerator.EciMode.Default, version <= 0 ? -1 : version))
            using (QRCoder.QRCode code = new QRCoder.QRCode(data))
            {
                return code.GetGraphic(scale < 1 ? 1 : scale, dark, light, false);
            }
        }
    }
}
