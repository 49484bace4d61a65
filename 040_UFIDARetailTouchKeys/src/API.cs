using System;
using System.Runtime.InteropServices;
using User32StandIn;

namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    /// 虚拟键盘与其宿主窗口之间使用的 Windows API（查找窗口、WM_COPYDATA 消息等）。
    /// 不在 Windows 上运行时（Mono），由 User32StandIn 的替身完成跨进程的查找与消息。
    /// </summary>
    public static class API
    {
        private static readonly bool IsWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;

        public enum eWindowLong
        {
            GWL_HWNDPARENT = -8
        }

        /// <summary>
        /// WM_COPYDATA 携带的数据
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct COPYDATASTRUCT
        {
            public IntPtr dwData;
            public int cbData;
            [MarshalAs(UnmanagedType.LPStr)]
            public string lpData;
        }

        public static int FindWindow(string lpClassName, string lpWindowName)
        {
            return IsWindows ? Win32.FindWindow(lpClassName, lpWindowName) : User32.FindWindow(lpClassName, lpWindowName);
        }

        public static int SendMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam)
        {
            return IsWindows ? Win32.SendMessage(hWnd, Msg, wParam, ref lParam) : User32.SendCopyData(hWnd, wParam, lParam.dwData, lParam.lpData);
        }

        /// <summary>
        /// 其他消息（如拖动窗口）在 Mono 下没有对应的处理，返回 0。
        /// </summary>
        public static int SendMessage(int hWnd, int Msg, int wParam, ref int lParam)
        {
            return IsWindows ? Win32.SendMessage(hWnd, Msg, wParam, ref lParam) : 0;
        }

        public static bool IsWindowVisible(int hWnd)
        {
            return IsWindows ? Win32.IsWindowVisible(hWnd) : User32.IsWindowVisible(hWnd);
        }

        public static bool ReleaseCapture()
        {
            return IsWindows ? Win32.ReleaseCapture() : true;
        }

        public static IntPtr GetForegroundWindow()
        {
            return IsWindows ? Win32.GetForegroundWindow() : User32.GetForegroundWindow();
        }

        public static IntPtr GetWindowLong(IntPtr hWnd, int nIndex)
        {
            return IsWindows ? Win32.GetWindowLong(hWnd, nIndex) : User32.GetOwner(hWnd);
        }

        private static class Win32
        {
            [DllImport("user32.dll", CharSet = CharSet.Auto)]
            public static extern int FindWindow(string lpClassName, string lpWindowName);

            [DllImport("user32.dll")]
            public static extern int SendMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);

            [DllImport("user32.dll")]
            public static extern int SendMessage(int hWnd, int Msg, int wParam, ref int lParam);

            [DllImport("user32.dll")]
            public static extern bool IsWindowVisible(int hWnd);

            [DllImport("user32.dll")]
            public static extern bool ReleaseCapture();

            [DllImport("user32.dll")]
            public static extern IntPtr GetForegroundWindow();

            [DllImport("user32.dll")]
            public static extern IntPtr GetWindowLong(IntPtr hWnd, int nIndex);
        }
    }
}
