/*
 * Renders an image layout element: CreateImage supplies a blank canvas sized to the element's
 * Width and Height, and the template image found by the element's Path is drawn centred on it at
 * its own size. If no template image is found, the blank canvas is returned.
 */
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ImageLayoutElementImageBuilder : LayoutElementImageBuilder
    {
        private ImageLayoutElement imageLayoutElement;

        public ImageLayoutElementImageBuilder(ImageLayoutElement imageLayoutElement)
        {
            this.imageLayoutElement = imageLayoutElement;
        }

        public override Image GetImage()
        {
            Image image = CreateImage(imageLayoutElement.Width, imageLayoutElement.Height);
            Graphics graphics = Graphics.FromImage(image);

            Image templateImage = TemplateImageManager.Instance.GetImage(imageLayoutElement.Path);
            if(templateImage == null)
            {
                return image;
            }

            // These are centring offsets. A template larger than the element gives negative
            // offsets: an element 100 wide with a template 140 wide gives x = -20, so 20 pixels
            // are cut off each side.
            int x = (imageLayoutElement.Width - templateImage.Width) /2;
            int y = (imageLayoutElement.Height - templateImage.Height)/2;
            int width = templateImage.Width;
            int height = templateImage.Height;

            graphics.DrawImage(templateImage, x, y, width, height);

            return image;
        }
    }
}
