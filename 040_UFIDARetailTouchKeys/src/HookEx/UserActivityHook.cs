using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace UFIDA.Retail.HookEx
{
    /// <summary>
    /// 全局键盘事件：KeyValue 为虚拟键码，Flags 为低级键盘钩子的标志（第 0 位为扩展键，如右侧的 Ctrl、Alt）。
    /// </summary>
    public class KeyExEventArgs : KeyEventArgs
    {
        private readonly int flags;

        public KeyExEventArgs(Keys keyData, int flags) : base(keyData)
        {
            this.flags = flags;
        }

        public int Flags
        {
            get { return flags; }
        }
    }

    /// <summary>
    /// 全局鼠标事件：Location 为屏幕坐标。
    /// </summary>
    public class MouseExEventArgs : MouseEventArgs
    {
        public MouseExEventArgs(MouseButtons button, int clicks, int x, int y, int delta)
            : base(button, clicks, x, y, delta)
        {
        }
    }

    /// <summary>
    /// 全局（低级）键盘、鼠标钩子：把整个桌面的按键和鼠标动作报告给屏幕键盘。
    /// </summary>
    public class UserActivityHook
    {
        private const int WH_KEYBOARD_LL = 13;
        private const int WH_MOUSE_LL = 14;
        private const int WM_KEYDOWN = 0x0100;
        private const int WM_KEYUP = 0x0101;
        private const int WM_SYSKEYDOWN = 0x0104;
        private const int WM_SYSKEYUP = 0x0105;
        private const int WM_LBUTTONDOWN = 0x0201;
        private const int WM_RBUTTONDOWN = 0x0204;
        private const int WM_MBUTTONDOWN = 0x0207;

        [StructLayout(LayoutKind.Sequential)]
        private struct KeyboardHookStruct
        {
            public int vkCode;
            public int scanCode;
            public int flags;
            public int time;
            public IntPtr dwExtraInfo;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct MouseHookStruct
        {
            public Point pt;
            public int mouseData;
            public int flags;
            public int time;
            public IntPtr dwExtraInfo;
        }

        private IntPtr keyboardHook = IntPtr.Zero;
        private IntPtr mouseHook = IntPtr.Zero;
        // The delegates handed to Windows must live as long as the hooks do.
        private NativeMethods.HookProc keyboardProc;
        private NativeMethods.HookProc mouseProc;

        public event EventHandler<KeyExEventArgs> KeyDown;
        public event EventHandler<KeyExEventArgs> KeyUp;
        public event EventHandler<MouseExEventArgs> MouseActivity;

        public UserActivityHook(bool installMouseHook, bool installKeyboardHook)
        {
            IntPtr module = Marshal.GetHINSTANCE(typeof(UserActivityHook).Module);
            if (installMouseHook)
            {
                mouseProc = MouseHookProc;
                mouseHook = NativeMethods.SetWindowsHookEx(WH_MOUSE_LL, mouseProc, module, 0);
                if (mouseHook == IntPtr.Zero)
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }
            }
            if (installKeyboardHook)
            {
                keyboardProc = KeyboardHookProc;
                keyboardHook = NativeMethods.SetWindowsHookEx(WH_KEYBOARD_LL, keyboardProc, module, 0);
                if (keyboardHook == IntPtr.Zero)
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }
            }
        }

        private IntPtr KeyboardHookProc(int nCode, IntPtr wParam, IntPtr lParam)
        {
            if (nCode >= 0)
            {
                KeyboardHookStruct info = (KeyboardHookStruct)Marshal.PtrToStructure(lParam, typeof(KeyboardHookStruct));
                int message = wParam.ToInt32();
                EventHandler<KeyExEventArgs> handler = null;
                if (message == WM_KEYDOWN || message == WM_SYSKEYDOWN)
                {
                    handler = KeyDown;
                }
                else if (message == WM_KEYUP || message == WM_SYSKEYUP)
                {
                    handler = KeyUp;
                }
                if (handler != null)
                {
                    handler(this, new KeyExEventArgs((Keys)info.vkCode, info.flags));
                }
            }
            return NativeMethods.CallNextHookEx(keyboardHook, nCode, wParam, lParam);
        }

        private IntPtr MouseHookProc(int nCode, IntPtr wParam, IntPtr lParam)
        {
            if (nCode >= 0 && MouseActivity != null)
            {
                MouseHookStruct info = (MouseHookStruct)Marshal.PtrToStructure(lParam, typeof(MouseHookStruct));
                MouseButtons button = MouseButtons.None;
                switch (wParam.ToInt32())
                {
                    case WM_LBUTTONDOWN:
                        button = MouseButtons.Left;
                        break;
                    case WM_RBUTTONDOWN:
                        button = MouseButtons.Right;
                        break;
                    case WM_MBUTTONDOWN:
                        button = MouseButtons.Middle;
                        break;
                }
                MouseActivity(this, new MouseExEventArgs(button, button == MouseButtons.None ? 0 : 1, info.pt.X, info.pt.Y, 0));
            }
            return NativeMethods.CallNextHookEx(mouseHook, nCode, wParam, lParam);
        }
    }
}
