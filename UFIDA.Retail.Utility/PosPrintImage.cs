/*
 * An immutable pairing of a printed image with a cut-paper flag; both are set only in the
 * constructor.
 */
using System.Drawing;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 小票打印的一幅图像；NeedCutPaper 为 true 时表示此处切纸，不打印图像
    /// </summary>
    public class PosPrintImage
    {
        public PosPrintImage(Image printImage, bool needCutPaper)
        {
            this.PrintImage = printImage;
            this.NeedCutPaper = needCutPaper;
        }

        public Image PrintImage { get; private set; }

        public bool NeedCutPaper { get; private set; }
    }
}
