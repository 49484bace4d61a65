/*
 * Base for builders that render one layout element as an image. CreateImage makes a blank bitmap
 * at the application's fixed resolution. The virtual GetImage and GetPosPrintImage return null
 * unless a subclass overrides them.
 */
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public abstract class LayoutElementImageBuilder
    {
        protected LayoutElementImageBuilder()
        {
        }

        /// <summary>
        /// 创建布局元素的图片
        /// </summary>
        /// <returns></returns>
        protected Image CreateImage(int width,int height)
        {
            Bitmap image = new Bitmap(width, height);
            // The same resolution is applied on both axes, so every element image shares one DPI.
            // A width or height of zero or less makes the Bitmap constructor throw.
            image.SetResolution(ApplicationConstants.ImageResulotion, ApplicationConstants.ImageResulotion);
            return image;
        }

        /// <summary>
        /// 获取文本图片
        /// </summary>
        /// <returns></returns>
        public virtual Image GetImage()
        {
            return null;
        }

        public virtual UFIDA.Retail.Utility.PosPrintImage GetPosPrintImage()
        {
            return null;
        }
    }
}
