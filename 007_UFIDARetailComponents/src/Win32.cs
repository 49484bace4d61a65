/*
 * Declares user32 functions for window device contexts, keyboard layouts, carets, the focused
 * window and window animation. It also defines constants for AnimateWindow flags and non-client
 * hit testing. Each member is a direct P/Invoke, so callers pass raw handles and pair resource
 * calls themselves.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// The AW_ flags are bits combined with |; for example, AW_SLIDE | AW_ACTIVATE |
    /// AW_HOR_POSITIVE is 0x00060001, which shows a window sliding in from the left.
    /// </summary>
    public static class Win32
    {
      #region 引入的API
      /// <summary>   
      /// 动画效果常数   
      /// </summary>   
      /// <summary>   
      /// 从左向右打开窗口   
      /// </summary>   
      public const int AW_HOR_POSITIVE = 1;
      /// <summary>   
      /// 从右向左打开窗口   
      /// </summary>   
      public const int AW_HOR_NEGATIVE = 2;
      /// <summary>   
      /// 从上向下打开窗口   
      /// </summary>   
      public const int AW_VER_POSITIVE = 4;
      /// <summary>   
      /// 从下向上打开窗口   
      /// </summary>   
      public const int AW_VER_NEGATIVE = 8;
      /// <summary>   
      /// 收缩窗口效果   
      /// </summary>   
      public const int AW_CENTER = 16;
      /// <summary>   
      /// 隐藏窗口   
      /// </summary>   
      public const int AW_HIDE = 0X00010000;
      /// <summary>   
      /// 激活窗口。在使用了AW_HIDE参数时不能使用该参数。   
      /// </summary>   
      public const int AW_ACTIVATE = 0X00020000;
      /// <summary>   
      /// 乎动窗口。如果指定了AW_CENTER参数，则该参数被忽略。   
      /// </summary>   
      public const int AW_SLIDE = 0X00040000;
      /// <summary>   
      /// 淡入淡出效果。   
      /// </summary>   
      public const int AW_BLEND = 0X00080000;
      /// <summary>
      /// 非客户区测试消息及其结果（客户区、标题栏），非客户区双击消息
      /// </summary>
      public const int WM_NCHITTEST = 0x0084;
      /// <summary>
      /// Sent for a double-click in the non-client area, such as the caption.
      /// </summary>
      public const int WM_NCLBUTTONDBLCLK = 0x00A3;
      /// <summary>
      /// These are hit-test codes a WM_NCHITTEST handler returns; answering HTCAPTION where Windows
      /// computed HTCLIENT lets the user drag a window by its client area.
      /// </summary>
      public const int HTCLIENT = 1;
      public const int HTCAPTION = 2;

      /// <summary>
      /// Gets a DC for the whole window, non-client area included; each one must be released with
      /// ReleaseDC using the same window handle.
      /// </summary>
      [DllImport("user32.dll ")]
      public static extern IntPtr GetWindowDC(IntPtr hWnd);

      [DllImport("user32.dll ")]
      public static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);

      /// <summary>
      /// Switches the thread's input language to a layout handle, such as one from
      /// LoadKeyboardLayout or GetKeyboardLayoutList.
      /// </summary>
      [DllImport("user32", EntryPoint = "ActivateKeyboardLayout")]
      public static extern uint ActivateKeyboardLayout(IntPtr hkl, uint Flags);

      /// <summary>
      /// The layout identifier is passed as an eight-hex-digit string.
      /// </summary>
      [DllImport("user32", EntryPoint = "LoadKeyboardLayout")]
      public static extern uint LoadKeyboardLayout(string pwszKLID, uint Flags);

      /// <summary>
      /// Called with nBuff 0, it returns the number of installed layouts, which sizes the array for
      /// a second call.
      /// </summary>
      [DllImport("user32", EntryPoint = "GetKeyboardLayoutList")]
      public static extern uint GetKeyboardLayoutList(int nBuff, uint[] List);

      /// <summary>
      /// A new caret starts hidden, so ShowCaret must follow; DestroyCaret removes it.
      /// </summary>
      [DllImport("user32.dll ")]
      public static extern int CreateCaret(int hwnd, int hBitmap, int nWidth, int nHeight);

      [DllImport("user32.dll ")]
      public static extern int ShowCaret(int hwnd);

      [DllImport("user32.dll ")]
      public static extern int DestroyCaret();

      /// <summary>
      /// Returns the focused window of the calling thread's queue, or zero when there is none.
      /// </summary>
      [DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
      public extern static IntPtr GetFocus();


      /// <summary>
      /// dwTime is the animation length in milliseconds, and dwFlags combines the AW_ constants.
      /// </summary>
      [DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
      public static extern bool AnimateWindow(IntPtr hwnd, int dwTime, int dwFlags);
      #endregion
    }
}
