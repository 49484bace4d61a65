/*
 * Builds a bitmap of the given size whose outer band of pixels is painted in the rim colour and
 * whose inside is filled with the background colour, giving a rectangle with a border of the
 * chosen thickness.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    class ImageCreated
    {
        /// <summary>
        /// 生成带矩形边框图片
        /// </summary>
        public static Image CreateWithRectangleRim(int width, int height,
             Color backgroundColor,int rimThickness, Color rimColor)
        {
            Bitmap image = new Bitmap(width, height);
            for (int i = 0; i < height; i++)
                for (int j = 0; j < width; j++)
                {
                    // The first rimThickness rows and the last rimThickness rows take the rim
                    // colour; for example, height 10 with thickness 2 paints rows 0, 1, 8 and 9.
                    if (i < rimThickness || i >= height-rimThickness)
                        // 上面和下面的边
                        image.SetPixel(j, i, rimColor);
                    else if (j < rimThickness || j >= width-rimThickness)
                        // 左边和右边
                        image.SetPixel(j, i, rimColor);
                    else
                        image.SetPixel(j, i, backgroundColor); // 中间空白
                }
            return image;
        }        
    }
}
