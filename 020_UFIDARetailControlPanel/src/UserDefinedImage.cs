namespace UFIDA.Retail.ControlPanel
{
    using System.Drawing;

    /// <summary>
    /// Cuts the part of the login's background under a control, so the control draws the same
    /// picture as the form behind it.
    /// </summary>
    public class UserDefinedImage
    {
        private static readonly UserDefinedImage instance = new UserDefinedImage();

        private UserDefinedImage()
        {
        }

        public static UserDefinedImage Create()
        {
            return instance;
        }

        /// <summary>
        /// The width x height part of the image at (x, y); what lies outside the image stays
        /// transparent. Null without an image or with an empty size.
        /// </summary>
        public Image CutImage(Image image, int x, int y, int width, int height)
        {
            if (image == null || width <= 0 || height <= 0)
            {
                return null;
            }
            Bitmap part = new Bitmap(width, height);
            using (Graphics g = Graphics.FromImage(part))
            {
                g.DrawImage(image, new Rectangle(0, 0, width, height), new Rectangle(x, y, width, height), GraphicsUnit.Pixel);
            }
            return part;
        }
    }
}
