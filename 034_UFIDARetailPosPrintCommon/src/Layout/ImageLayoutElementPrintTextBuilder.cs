/*
 * Holds the image element it is given but adds no override, so it builds print text purely through
 * the base builder.
 */
namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// 图片布局元素打印文本构造器
    /// </summary>
    public class ImageLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        private ImageLayoutElement imageLayoutElement;

        public ImageLayoutElementPrintTextBuilder(ImageLayoutElement imageLayoutElement)
        { 
            this.imageLayoutElement = imageLayoutElement;
        }

    }
}
