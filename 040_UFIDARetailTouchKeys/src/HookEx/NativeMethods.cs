using System;
using System.Runtime.InteropServices;
using User32StandIn;

namespace UFIDA.Retail.HookEx
{
    /// <summary>
    /// SendInput 的一条输入；本键盘只发送键盘输入（type = 1）。
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct Input
    {
        public int type;
        public KeyboardInput ki;
    }

    /// <summary>
    /// KEYBDINPUT。末尾的两个填充字段使 Input 与 Windows 的 INPUT（其联合体以 MOUSEINPUT 为最大）同样大小。
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct KeyboardInput
    {
        public short wVk;
        public short wScan;
        public uint dwFlags;
        public uint time;
        public IntPtr dwExtraInfo;
        private int padding1;
        private int padding2;
    }

    /// <summary>
    /// 键盘钩子、模拟按键、窗口样式所用的 Windows API。
    /// 不在 Windows 上运行时（Mono），钩子与 SendInput 由 User32StandIn 的替身承接（按键经 X 的 XTest 送往焦点窗口），其余调用返回 0。
    /// </summary>
    public static class NativeMethods
    {
        private static readonly bool IsWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;

        public delegate IntPtr HookProc(int nCode, IntPtr wParam, IntPtr lParam);

        public static uint SendInput(uint nInputs, Input[] pInputs, int cbSize)
        {
            if (IsWindows)
            {
                return Win32.SendInput(nInputs, pInputs, cbSize);
            }
            short[] keys = new short[nInputs];
            bool[] keyUps = new bool[nInputs];
            for (int i = 0; i < nInputs; i++)
            {
                keys[i] = pInputs[i].ki.wVk;
                keyUps[i] = (pInputs[i].ki.dwFlags & KeyboardConstaint.KEYEVENTF_KEYUP) != 0;
            }
            return User32.SendInput(keys, keyUps);
        }

        public static uint GetTickCount()
        {
            return IsWindows ? Win32.GetTickCount() : (uint)Environment.TickCount;
        }

        public static short GetKeyState(int nVirtKey)
        {
            return IsWindows ? Win32.GetKeyState(nVirtKey) : (short)0;
        }

        public static int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong)
        {
            return IsWindows ? Win32.SetWindowLong(hWnd, nIndex, dwNewLong) : 0;
        }

        public static IntPtr GetWindowLong(IntPtr hWnd, int nIndex)
        {
            return IsWindows ? Win32.GetWindowLong(hWnd, nIndex) : IntPtr.Zero;
        }

        public static IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
        {
            return IsWindows ? Win32.SendMessage(hWnd, msg, wParam, lParam) : IntPtr.Zero;
        }

        public static IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, int dwThreadId)
        {
            return IsWindows ? Win32.SetWindowsHookEx(idHook, lpfn, hMod, dwThreadId) : User32.SetWindowsHookEx(idHook);
        }

        public static IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam)
        {
            return Win32.CallNextHookEx(hhk, nCode, wParam, lParam);
        }

        private static class Win32
        {
            [DllImport("user32.dll", SetLastError = true)]
            public static extern uint SendInput(uint nInputs, Input[] pInputs, int cbSize);

            [DllImport("kernel32.dll")]
            public static extern uint GetTickCount();

            [DllImport("user32.dll")]
            public static extern short GetKeyState(int nVirtKey);

            [DllImport("user32.dll")]
            public static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

            [DllImport("user32.dll")]
            public static extern IntPtr GetWindowLong(IntPtr hWnd, int nIndex);

            [DllImport("user32.dll")]
            public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

            [DllImport("user32.dll", SetLastError = true)]
            public static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, int dwThreadId);

            [DllImport("user32.dll")]
            public static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);
        }
    }
}
