/*
 * Turns text into a QR code bitmap with the ThoughtWorks encoder, reached through one shared
 * instance that is created lazily. GetCodeImage puts a default link in place of empty text or text
 * containing a bracket, and returns null for the literal noprint. Otherwise it retries the
 * encoding at rising symbol versions until one succeeds.
 */
using System;
using System.Text;
using System.Drawing;
using System.Data;
using System.Data.OleDb;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using ThoughtWorks.QRCode.Codec;

namespace UFIDA.Retail.PosPrint.Common
{
    public class QRCodeManager
    {
        static QRCodeManager _instance;
        /// <summary>
        /// Creates the instance on first read and returns that same object on later reads.
        /// </summary>
        public static QRCodeManager Instance
        {
            get
            {
                if ( _instance == null)
                {
                    _instance = new QRCodeManager();
                }
                return _instance;
            }
        }

        DataTable m_Code128 = new DataTable();

        uint m_Height = 40;
        public uint Height
        {
            get { return m_Height; }
            set { m_Height = value; }
        }
        private Font m_ValueFont;
        public System.Drawing.Font ValueFont
        {
            get { return m_ValueFont; }
            set { m_ValueFont = value; }
        }

        private byte m_Magnify;
        public byte Magnify
        {
            get { return m_Magnify; }
            set { m_Magnify = value; }
        }

        public Bitmap GetCodeImage(string p_Text)
        {
            // The default is put in before the noprint check, so empty, null or bracketed text
            // gives a code for the default link instead of null.
            if ( string.IsNullOrEmpty(p_Text) || p_Text.Contains("["))
            {
                p_Text = "www.einvoice.example";
            }
            if (p_Text.Equals("noprint"))
            { return null;}
            // 防止条码出错，添加一个默认值;
            QRCodeEncoder qrCodeEncoder = new QRCodeEncoder();
            qrCodeEncoder.QRCodeBackgroundColor = System.Drawing.Color.White;
            qrCodeEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE;
			qrCodeEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE;
            qrCodeEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.M;
            qrCodeEncoder.QRCodeScale = 4;
            int currentVersion = 0;
            qrCodeEncoder.QRCodeVersion = currentVersion;
            Bitmap image = null;
            // Each failed Encode raises the version by one, so versions 0 through 8 are tried: at
            // most nine attempts. If version 8 also throws, currentVersion becomes 9, the loop
            // ends, and null is returned.
            while( image == null && currentVersion <= 8)
            {
                try
                {
                    image = qrCodeEncoder.Encode(p_Text, System.Text.Encoding.UTF8);
                }
                catch
                {
                    currentVersion++;
                    qrCodeEncoder.QRCodeVersion = currentVersion;
                }
            }
            return image;
        }
    }
    
}
