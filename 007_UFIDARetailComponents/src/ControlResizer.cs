/*
 * Lays out a caption control and a content control side by side inside a detail area. The caption
 * width comes from measuring text with GDI+ in the caption's font, and the content control fills
 * whatever width remains. Resize gets the width through SetCaptionWidth and GetCaptionWidth, then
 * pins both controls to the top and applies fixed heights from ApplicationConstraints.
 * USetCaptionWidth is the U-control path: it widens the caption by one pixel from UGetCaptionWidth
 * and re-flows only the content control horizontally. All members are static or constant, so no
 * state is kept between calls.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
	/// <summary>
    /// 空间展开器.
	/// 用法: 
    /// 先调用Resize函数将明细区域移动到正确的位置; 
	/// 然后用SetCaptionWidth调整左侧Caption宽度.
	/// </summary>
	public class ControlResizer
	{
		/// <summary>
		/// 标题宽度的参考字符串：Ex 控件、U 控件的标题不短于它的宽度
		/// </summary>
		public const string C_ReferString = "单据编号：";
		/// <summary>
		/// GetCaptionWidth uses C_ReferString and UGetCaptionWidth uses U_ReferString, both as the
		/// character-count threshold and as the minimum measured width.
		/// </summary>
		public const string U_ReferString = "单据编号：";

		#region public methods
		/// <summary>
		/// 调整窗口中对象的位置.
		/// </summary>
		/// <param name="sourceControl">与captionControl和contentControl同级的元素</param>
		/// <param name="captionControl">左侧点击区域.</param>
		/// <param name="contentControl">右边内容区域.</param>
		/// <param name="autoCaptionWidth">左侧点击区域宽度按内容调整(不小于参考字符串宽度).</param>
		public static void Resize(Control sourceControl, Control captionControl, Control contentControl, bool autoCaptionWidth)
		{
			// This must run first, because the Left and Width assignments below read the caption
			// width it sets.
			SetCaptionWidth(sourceControl, captionControl, autoCaptionWidth);

			captionControl.Top = 0;
			captionControl.Left = 0;
			contentControl.Left = captionControl.Width;
			contentControl.Top = 0;
			// Worked example: a 300-pixel source with a 70-pixel caption gives content at Left 70
			// with Width 230, so the two controls end exactly at the source's right edge.
			contentControl.Width = sourceControl.Width - captionControl.Width;
            // Heights do not depend on the text; the content row and the whole detail control
            // always take the configured constants.
            contentControl.Height = ApplicationConstraints.DetailSubControlHeight;
			sourceControl.Height = ApplicationConstraints.DetailControlHeight;
		}

		/// <summary>
		/// 调整captionControl的大小.
		/// </summary>
		/// <param name="sourceControl">与captionControl和contentControl同级的元素</param>
		/// <param name="captionControl"></param>
		/// <param name="autoCaptionWidth">左侧点击区域宽度按内容调整(不小于参考字符串宽度).</param>
		public static void SetCaptionWidth(Control sourceControl, Control captionControl, bool autoCaptionWidth)
		{
			captionControl.Width = GetCaptionWidth(sourceControl, captionControl, autoCaptionWidth);
		}

		/// <summary>
		/// 调整captionControl的大小.
		/// </summary>
		/// <param name="sourceControl">与captionControl和contentControl同级的元素</param>
		/// <param name="captionControl"></param>
		/// <param name="autoCaptionWidth">左侧点击区域宽度按内容调整(不小于参考字符串宽度).</param>
		public static int GetCaptionWidth(Control sourceControl, Control captionControl, bool autoCaptionWidth)
		{
			int captionWidth = 0;

			// Measurement uses the source control's graphics surface, so the result follows that
			// control's device context.
			Graphics g = sourceControl.CreateGraphics();
			if (autoCaptionWidth)
			{
				//是否多字节.
				if (captionControl.Text.Length > ControlResizer.C_ReferString.Length)
				{
					// Convert.ToInt32 rounds the float width to the nearest integer, so 83.6
					// becomes 84, and the extra 10 gives 94.
					captionWidth = Convert.ToInt32(
						g.MeasureString(captionControl.Text, captionControl.Font).Width) + 10;
				}
				else
				{
					// Short captions still get the reference string's width, which keeps captions
					// of different lengths the same width.
					SizeF size = g.MeasureString(ControlResizer.C_ReferString, captionControl.Font);
					captionWidth = Convert.ToInt32(size.Width);
				}
			}
			else
			{
				if (captionControl.Text.Length > ControlResizer.C_ReferString.Length)
				{
					SizeF size = g.MeasureString(captionControl.Text, captionControl.Font);
					captionWidth = Convert.ToInt32(size.Width) + 10;
				}
				else
				{
					SizeF size = g.MeasureString(ControlResizer.C_ReferString, captionControl.Font);
					captionWidth = Convert.ToInt32(size.Width);
				}
			}
			return captionWidth;
		}

		/// <summary>
		/// 调整captionControl的大小.
		/// </summary>
		/// <param name="sourceControl">与captionControl和contentControl同级的元素</param>
		/// <param name="captionControl"></param>
		/// <param name="contentControl"></param>
		/// <param name="autoCaptionWidth">左侧点击区域宽度按内容调整(不小于参考字符串宽度).</param>
		public static void USetCaptionWidth(Control sourceControl, Control captionControl, Control contentControl, bool autoCaptionWidth)
		{
			// Worked example: if UGetCaptionWidth returns 60, the caption becomes 61 wide, and in
			// a 300-pixel source the content starts at 61 with width 239.
			captionControl.Width = UGetCaptionWidth(sourceControl, captionControl, autoCaptionWidth) + 1;
			contentControl.Left = captionControl.Width;
			// Only the horizontal layout is touched here; Top and Height keep whatever values
			// Resize or the designer set.
			contentControl.Width = sourceControl.Width - captionControl.Width;
		}
        /// <summary>
        /// 计算captionControl的宽度.
        /// </summary>
        /// <param name="sourceControl">与captionControl和contentControl同级的元素</param>
        /// <param name="captionControl"></param>
        /// <param name="autoCaptionWidth">左侧点击区域宽度按内容调整(不小于参考字符串宽度).</param>
        public static int UGetCaptionWidth(Control sourceControl, Control captionControl, bool autoCaptionWidth)
        {
            int captionWidth = 0;

            Graphics g = sourceControl.CreateGraphics();
            // The logic matches GetCaptionWidth except that U_ReferString sets the threshold and
            // the minimum width.
            if (autoCaptionWidth)
            {
                //是否多字节.
                if (captionControl.Text.Length > ControlResizer.U_ReferString.Length)
                {
                    captionWidth = Convert.ToInt32(
                        g.MeasureString(captionControl.Text, captionControl.Font).Width) + 10;
                }
                else
                {
                    SizeF size = g.MeasureString(ControlResizer.U_ReferString, captionControl.Font);
                    captionWidth = Convert.ToInt32(size.Width);
                }
            }
            else
            {
                if (captionControl.Text.Length > ControlResizer.U_ReferString.Length)
                {
                    SizeF size = g.MeasureString(captionControl.Text, captionControl.Font);
                    captionWidth = Convert.ToInt32(size.Width) + 10;
                }
                else
                {
                    SizeF size = g.MeasureString(ControlResizer.U_ReferString, captionControl.Font);
                    captionWidth = Convert.ToInt32(size.Width);
                }
            }
            return captionWidth;
        }
		#endregion
	}
}
