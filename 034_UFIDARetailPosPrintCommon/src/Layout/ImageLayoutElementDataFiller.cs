/*
 * Subclass of LayoutElementDataFiller that only keeps the image element given to its constructor.
 */
namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ImageLayoutElementDataFiller : LayoutElementDataFiller
    {
        private ImageLayoutElement imageLayoutElement;

        public ImageLayoutElementDataFiller(ImageLayoutElement imageLayoutElement)
        {
            this.imageLayoutElement = imageLayoutElement;
        }
    }
}
