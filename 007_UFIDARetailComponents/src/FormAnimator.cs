using System;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 窗体动画
    /// </summary>
    public static class FormAnimator
    {
        /// <summary>
        /// These are the Win32 AnimateWindow flags. A direction flag can be used alone or combined
        /// with AW_SLIDE, and AW_HIDE makes the call hide the window instead of showing it.
        /// </summary>
        private const int AW_HOR_POSITIVE = 0x00000001;
        private const int AW_HOR_NEGATIVE = 0x00000002;
        private const int AW_VER_POSITIVE = 0x00000004;
        private const int AW_VER_NEGATIVE = 0x00000008;
        private const int AW_CENTER = 0x00000010;
        private const int AW_HIDE = 0x00010000;
        private const int AW_SLIDE = 0x00040000;
        private const int AW_BLEND = 0x00080000;

        /// <summary>
        /// 从左右到右逐渐打开的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void LeftToRightOpen(IntPtr hwnd, int dwTime)
        {
            // Without AW_SLIDE the system uses its default roll animation. dwTime is the animation
            // length in milliseconds, and the window is shown when the call finishes.
            Win32.AnimateWindow(hwnd, dwTime, AW_HOR_POSITIVE);
        }
        /// <summary>
        /// 从右向左逐渐打开的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void RightToLeftOpen(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_HOR_NEGATIVE);
        }
        /// <summary>
        /// 从上到下逐渐打开的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void UpToDownOpen(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_VER_POSITIVE);
        }
        /// <summary>
        /// 从下到上逐渐打开的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void DownToUpOpen(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_VER_NEGATIVE);
        }
        /// <summary>
        /// 从中心逐渐打开的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void DevelopOpen(IntPtr hwnd, int dwTime)
        {
            // AW_CENTER expands the window from its middle, so no direction flag is needed.
            Win32.AnimateWindow(hwnd, dwTime, AW_CENTER);
        }
        /// <summary>
        /// 逐渐打开的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void FadeOpen(IntPtr hwnd, int dwTime)
        {
            // AW_BLEND fades the window in. Windows applies it only to top-level windows.
            Win32.AnimateWindow(hwnd, dwTime, AW_BLEND);
        }
        /// <summary>
        /// 从左向右关闭的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void LeftToRightClose(IntPtr hwnd, int dwTime)
        {
            // AW_HIDE leaves the window hidden but not closed or disposed, so the caller still
            // decides what happens to the form afterwards.
            Win32.AnimateWindow(hwnd, dwTime, AW_SLIDE | AW_HIDE | AW_HOR_POSITIVE);
        }
        /// <summary>
        /// 从右向左的关闭的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void RightToLeftClose(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_SLIDE | AW_HIDE | AW_HOR_NEGATIVE);
        }
        /// <summary>
        /// 从上到下的关闭的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void UpToDownClose(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_SLIDE | AW_HIDE | AW_VER_POSITIVE);
        }
        /// <summary>
        /// 从下到上的关闭的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void DownToUpClose(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_SLIDE | AW_HIDE | AW_VER_NEGATIVE);
        }
        /// <summary>
        /// 从中心关闭的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void ConstrictionClose(IntPtr hwnd, int dwTime)
        {
            // With AW_HIDE, AW_CENTER collapses the window toward its middle.
            Win32.AnimateWindow(hwnd, dwTime, AW_SLIDE | AW_HIDE | AW_CENTER);
        }
        /// <summary>
        /// 逐渐消失的关闭的动画效果
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="dwTime"></param>
        public static void FadeClose(IntPtr hwnd, int dwTime)
        {
            Win32.AnimateWindow(hwnd, dwTime, AW_SLIDE | AW_HIDE | AW_BLEND);
        }
    }
}
