/*
 * Drives a touch keyboard that runs as its own process, on behalf of the host application. When no
 * window titled RetailTouchKeyBoard exists, it starts the keyboard executable from the
 * application's base directory; otherwise it reconfigures the keyboard that is already running.
 * Each command is a short text string, sent by the private SendMessage as a WM_COPYDATA message to
 * that window, so commands sent while the window is absent are dropped. The OpenKeyboard overloads
 * end in one of two workers: one takes a docking position and one takes explicit coordinates. Both
 * workers hide the keyboard before changing its settings and show it again last.
 */
using System;
using System.Text;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    /// 虚拟键盘控制
    /// </summary>
    /// <example>
    /// 以键盘左上角在(0,0)的位置展示大写英文键盘
    /// <code>KeyboardControl.OpenKeyboard(0, 0, true, InputMode.English);</code>
    /// </example>
    /// <example>
    /// 以键盘底部在桌面底部的位置展示大写英文键盘
    /// <code>KeyboardControl.OpenKeyboard(KeyBoardPosition.Bottom, true, InputMode.English);</code>
    /// </example>
    public static class KeyboardControl
    {
        /// <summary>
        /// 打开远程虚拟键盘，默认以键盘左上角在屏幕中心展示
        /// </summary>
        public static void OpenKeyboard()
        {
            // When no keyboard window is found, start the executable with no arguments and wait
            // until its window appears, calling DoEvents so the UI thread keeps processing
            // messages. A keyboard that is already running is only hidden and shown again, and no
            // other settings are sent to it.
            if (!KeyboardControl.IsRunning())
            {
                Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UFIDA.Retail.TouchKeys.EXE"));
                while (KeyboardControl.GetKeyboardHandle() == IntPtr.Zero)
                {
                    Application.DoEvents();
                }
            }
            else
            {
                KeyboardControl.Hide();
                KeyboardControl.Show();
            }
        }
        /// <summary>
        /// If IspopVirtkeyboard is false, this returns without doing anything. Otherwise it opens
        /// at (left, top) with the title shown and in English mode, by way of the overload that
        /// takes showTitle.
        /// </summary>
        public static void OpenKeyboard(int left, int top,bool IspopVirtkeyboard)
        {
            if (!IspopVirtkeyboard)
            {
                return;
            }
            OpenKeyboard(left, top, true, true);
        }
        /// <summary>
        /// Forwards to the coordinate worker with InputMode.English fixed, so this overload cannot
        /// choose another mode.
        /// </summary>
        public static void OpenKeyboard(int left, int top,bool showTitle, bool IspopVirtkeyboard)
        {
            if (!IspopVirtkeyboard)
            {
                return;
            }
            OpenKeyboard(left, top, showTitle, InputMode.English);
        }
        /// <summary>
        /// 打开远程虚拟键盘
        /// </summary>
        public static void OpenKeyboard(KeyBoardPosition position, bool showTitle, InputMode mode, bool IspopVirtkeyboard)
        {
            // A false IspopVirtkeyboard turns each overload that takes it into a no-op.
            if (!IspopVirtkeyboard)
            {
                return;
            }
            // A newly started process gets no arguments, so the position, title and mode passed
            // here are applied only in the branch where the keyboard is already running.
            if (!KeyboardControl.IsRunning())
            {
                Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UFIDA.Retail.TouchKeys.EXE"));
                while (KeyboardControl.GetKeyboardHandle() == IntPtr.Zero)
                {
                    Application.DoEvents();
                }
            }
            else
            {
                // Mode, docking position and title state are all sent while the keyboard is
                // hidden, and WM_SHOW is sent last.
                KeyboardControl.Hide();
                KeyboardControl.SetInputMode(mode);
                KeyboardControl.SetPosition(position);
                if (showTitle)
                {
                    KeyboardControl.ShowTitle();
                }
                else
                {
                    KeyboardControl.HideTitle();
                }
                KeyboardControl.Show();
            }
        }

        /// <summary>
        /// 打开远程虚拟键盘，指定虚拟键盘的展示位置
        /// </summary>
        public static void OpenKeyboard(int left, int top,bool showTitle, InputMode mode,bool IspopVirtkeyboard)
        {
            if (!IspopVirtkeyboard)
            {
                return;
            }
            // Coordinate worker: on first launch the settings are passed as command-line
            // arguments, which Program.Main reads. On later calls they are sent as messages.
            if (!KeyboardControl.IsRunning())
            {
                // The arguments are separated by spaces: left, top, showTitle as True or False,
                // and the mode's integer value. For example, left 0 and top 400 with the title
                // shown gives "0 400 True n", where n is (int)mode. Program lowercases the third
                // argument before comparing it with "true".
                string paras = string.Format("{0} {1} {2} {3}", left, top, showTitle, ((int)mode));
                Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UFIDA.Retail.TouchKeys.EXE"),paras);

                while (KeyboardControl.GetKeyboardHandle() == IntPtr.Zero)
                {
                    Application.DoEvents();
                }
            }
            else
            {
                KeyboardControl.Hide();
                KeyboardControl.SetInputMode(mode);
                // WM_CENTER is sent before WM_SETLOCATION, so the explicit coordinates are the
                // last placement the keyboard receives.
                KeyboardControl.SetPosition(KeyBoardPosition.Center);
                KeyboardControl.SetLocation(left, top);
                if (showTitle)
                {
                    KeyboardControl.ShowTitle();
                }
                else
                {
                    KeyboardControl.HideTitle();
                }
                KeyboardControl.Show();
            }
        }

        /// <summary>
        /// 打开远程虚拟键盘
        /// </summary>
        public static void OpenKeyboard(int left, int top)
        {
            // Passes true for the flag, which leads to the coordinate worker with the title shown
            // and English mode.
            OpenKeyboard(left, top, true);
        }

        /// <summary>
        /// 打开远程虚拟键盘
        /// </summary>
        public static void OpenKeyboard(KeyBoardPosition position, bool showTitle, InputMode mode)
        {
            // Passes true for IspopVirtkeyboard, so this overload always opens the keyboard.
            OpenKeyboard(position,showTitle,mode,true);
        }

        /// <summary>
        /// 打开远程虚拟键盘
        /// </summary>
        public static void OpenKeyboard(int left, int top, bool showTitle, InputMode mode)
        {
            // Passes true for IspopVirtkeyboard, so this overload always opens the keyboard.
            OpenKeyboard(left,top,showTitle,mode,true);
        }

        /// <summary>
        /// 关闭远程虚拟键盘
        /// </summary>
        public static void CloseKeyboard()
        {
            // Runs cmd.exe without a window and writes a taskkill line to it. That line force-ends
            // every process whose image name is ufida.retail.touchkeys.exe, then exit is written.
            // The call blocks until the shell exits.
            Process p = new Process();
            p.StartInfo.CreateNoWindow = true;
            p.StartInfo.UseShellExecute = false;
            p.StartInfo.RedirectStandardInput = true;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.FileName = "cmd.exe";
            p.Start();
            p.StandardInput.WriteLine("taskkill /f /im ufida.retail.touchkeys.exe");
            p.StandardInput.WriteLine("exit");
            p.WaitForExit();
            p.Close();
        }

        /// <summary>
        /// 显示移动按钮
        /// </summary>
        public static void ShowTitle()
        {
            SendMessage("WM_SHOWTITLE");
        }

        /// <summary>
        /// 隐藏移动按钮
        /// </summary>
        public static void HideTitle()
        {
            SendMessage("WM_HIDETITLE");
        }

        /// <summary>
        /// 显示键盘
        /// </summary>
        public static void Show()
        {
            SendMessage("WM_SHOW");
        }

        /// <summary>
        /// 隐藏键盘
        /// </summary>
        public static void Hide()
        {
            SendMessage("WM_HIDE");
        }

        /// <summary>
        /// 将键盘移动到屏幕特定位置，可以指定上、下、左、右、中
        /// </summary>
        public static void SetPosition(KeyBoardPosition position)
        {
            // Top, Bottom, Left and Right each have their own message. Any other value, including
            // Center, sends WM_CENTER.
            switch (position)
            {
                case KeyBoardPosition.Top:
                    SendMessage("WM_TOP");
                    break;
                case KeyBoardPosition.Bottom:
                    SendMessage("WM_BOTTOM");
                    break;
                case KeyBoardPosition.Left:
                    SendMessage("WM_LEFT");
                    break;
                case KeyBoardPosition.Right:
                    SendMessage("WM_RIGHT");
                    break;
                default:
                    SendMessage("WM_CENTER");
                    break;
            }
        }

        /// <summary>
        /// 指定键盘展示的位置，以键盘左上位置
        /// </summary>
        public static void SetLocation(int left, int top)
        {
            // The coordinates follow '|' separators. For example, (10, 20) sends
            // "WM_SETLOCATION|10|20".
            SendMessage(string.Format("WM_SETLOCATION|{0}|{1}", left, top));
        }

        /// <summary>
        /// 指定最小化键盘展示的位置，以键盘左上位置
        /// </summary>
        public static void SetMinLocation(int left, int top)
        {
            // Uses the same format as SetLocation, under the WM_SETMINLOCATION prefix.
            SendMessage(string.Format("WM_SETMINLOCATION|{0}|{1}", left, top));
        }


        /// <summary>
        /// 添加键盘的父窗口句柄
        /// </summary>
        /// <param name="hwnd">父窗口句柄</param>
        public static void AddParentHandle(IntPtr hwnd)
        {
            // The handle is written as its decimal value after the '|'.
            SendMessage(string.Format("WM_ADD_HANDLE|{0}", hwnd));
        }

        /// <summary>
        /// 移除键盘的父窗口句柄
        /// </summary>
        /// <param name="hwnd">父窗口句柄</param>
        public static void RemoveParentHandle(IntPtr hwnd)
        {
            SendMessage(string.Format("WM_REMOVE_HANDLE|{0}", hwnd));
        }

        /// <summary>
        /// 输入模式
        /// </summary>
        /// <param name="mode"></param>
        public static void SetInputMode(InputMode mode)
        {
            // Chinese and Numeric have their own messages. Every other mode value falls back to
            // WM_ENGLISH.
            switch (mode)
            {
                case InputMode.Chinese:
                    SendMessage("WM_CHINESE");
                    break;
                case InputMode.Numeric:
                    SendMessage("WM_NUMERIC");
                    break;
                default:
                    SendMessage("WM_ENGLISH");
                    break;
            }
        }

        /// <summary>
        /// 最小化样式
        /// </summary>
        /// <param name="iMinStyle">最小化样式：0－显示TextBox(缺省方式);1－隐藏TextBox(关闭按钮等向左移动)（无边窗体UI专用模式）</param>
        public static void SetMinStyle(int iMinStyle)
        {
            // Only 0 selects the normal style; any other value sends the special style.
            if (iMinStyle == 0)
            {
                SendMessage("WM_NormalMinStyle");
            }
            else
            {
                SendMessage("WM_SpecialMinStyle");
            }
        }

        /// <summary>
        /// 向虚拟键盘发送消息
        /// </summary>
        private static void SendMessage(string strMsg)
        {
            // Looks up the keyboard window by its title on every call. When no window matches, the
            // message is dropped without an error.
            int keyboardHwnd = API.FindWindow(null, "RetailTouchKeyBoard");

            if (keyboardHwnd != 0)
            {
                API.COPYDATASTRUCT MyCDS;

                // dwData is always 100, the same value that SetUICulture uses.
                MyCDS.dwData = (IntPtr)100;
                MyCDS.lpData = strMsg;
                // cbData counts the UTF-8 bytes of the text plus one more byte. For example,
                // "WM_SHOW" gives 7 + 1 = 8.
                MyCDS.cbData = Encoding.UTF8.GetBytes(strMsg).Length + 1;

                // 0x4A is the Win32 message number for WM_COPYDATA.
                API.SendMessage(keyboardHwnd, 0x4A, 0, ref MyCDS);
            }
        }

        /// <summary>
        /// 虚拟键盘是否在运行
        /// </summary>
        public static bool IsRunning()
        {
            // "Running" here means that a window with this title exists.
            int keyboardHwnd = API.FindWindow(null, "RetailTouchKeyBoard");
            return keyboardHwnd != 0;
        }

        /// <summary>
        /// 获取虚拟键盘句柄
        /// </summary>
        public static IntPtr GetKeyboardHandle()
        {
            // The int result is cast to IntPtr, so a missing window gives IntPtr.Zero. The
            // OpenKeyboard wait loops check for that value.
            int keyboardHwnd = API.FindWindow(null, "RetailTouchKeyBoard");
            return ((IntPtr)keyboardHwnd);
        }

        public static bool IsWindowVisible()
        {
            // The lookup result goes straight to API.IsWindowVisible, without checking it for 0.
            int keyboardHwnd = API.FindWindow(null, "RetailTouchKeyBoard");
            return API.IsWindowVisible(keyboardHwnd);
        }

        /// <summary>
        /// 设置虚拟键盘的语言。目前支持的语言有：中文、英文
        /// </summary>
        /// <param name="cultureName">语言信息 zh-CN、en-US</param>
        public static void SetUICulture(string cultureName)
        { 
            // The culture name is appended with no separator, for example "WM_SETCULTUREzh-CN",
            // unlike the location commands, which use '|'.
            int keyboardHwnd = API.FindWindow(null, "RetailTouchKeyBoard");
            API.COPYDATASTRUCT MyCDS=new API.COPYDATASTRUCT();;

            if (keyboardHwnd != 0)
            {
                MyCDS.dwData = (IntPtr)100;
                MyCDS.lpData = "WM_SETCULTURE"+ cultureName;
                MyCDS.cbData = Encoding.UTF8.GetBytes(MyCDS.lpData).Length + 1;

                API.SendMessage(keyboardHwnd, 0x4A, 0, ref MyCDS);
            }
        }

        /// <summary>
        /// 获取指定模式下的虚拟键盘的宽度
        /// </summary>
        public static int GetKeyboardWidth(InputMode mode)
        {
            // Numeric mode returns NUM_FORM_WIDTH; every other mode returns FORM_WIDTH.
            return ((mode == InputMode.Numeric) ? UFormKeyboard.NUM_FORM_WIDTH: UFormKeyboard.FORM_WIDTH);
        }

        /// <summary>
        /// 获取指定模式下的虚拟键盘的高度
        /// </summary>
        public static int GetKeyboardHeight(InputMode mode)
        {
            // Returns FORM_HEIGHT for every mode; the mode parameter is not used.
            return UFormKeyboard.FORM_HEIGHT;
        }
    }
}
