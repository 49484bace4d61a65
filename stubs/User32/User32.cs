// Stand-in for the Windows window manager (user32.dll) where the program runs under Mono, which has
// no user32. Only the calls the program makes are here, for the touch keyboard and its hosts.
//
// Windows finds a top-level window of any process by its caption and delivers WM_COPYDATA to it.
// Here each process that makes one of these calls starts a small host on 127.0.0.1 (a port the
// system picks, written to a file named after the process id, in a folder of the temp directory kept
// per X display). FindWindow asks every host for an open form with that caption; SendCopyData hands
// the text to the host of the window, which builds the COPYDATASTRUCT in its own memory and gives the
// message to the window's WndProc on the window's thread, and answers once it is handled, as
// SendMessage does.
//
// Global input hooks have nothing to attach to here: SetWindowsHookEx returns a handle that never
// calls back. SendInput types its keys under X with the XTest extension (Debian's libXtst), into the
// window that has the X input focus. Clicking the touch keyboard gives its own window that focus,
// which a keyboard on Windows never takes; so this process watches the focus, and its keys go to the
// window of another process that held the focus last.
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace User32StandIn
{
    public static class User32
    {
        private const int WM_COPYDATA = 0x004A;

        private static readonly object startLock = new object();
        private static readonly int ownId = Process.GetCurrentProcess().Id;
        private static readonly string hostDir = Path.Combine(Path.GetTempPath(), "retail-user32" + DisplayName());
        private static readonly MethodInfo wndProc = typeof(Control).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic);
        private static TcpListener listener;

        /// <summary>
        /// The handle of an open form, in any process, whose caption is windowName; 0 when none.
        /// </summary>
        public static int FindWindow(string className, string windowName)
        {
            Start();
            string hwnd = Ask("FIND\t" + windowName, FindLocal(windowName));
            return hwnd == null ? 0 : (int)long.Parse(hwnd);
        }

        public static bool IsWindowVisible(int hWnd)
        {
            Start();
            return Ask("VISIBLE\t" + hWnd, VisibleLocal(hWnd)) == "1";
        }

        /// <summary>
        /// Sends WM_COPYDATA carrying data to the window and returns the window's result.
        /// </summary>
        public static int SendCopyData(int hWnd, int wParam, IntPtr dwData, string data)
        {
            Start();
            string request = string.Format("COPYDATA\t{0}\t{1}\t{2}\t{3}", hWnd, wParam, (long)dwData,
                Convert.ToBase64String(Encoding.UTF8.GetBytes(data ?? string.Empty)));
            string result = Ask(request, CopyDataLocal(hWnd, wParam, dwData, data));
            return result == null ? 0 : (int)long.Parse(result);
        }

        /// <summary>
        /// The keyboard's global hooks: nothing calls them back here. Their start also starts the
        /// watch of the focus that SendInput types into.
        /// </summary>
        public static IntPtr SetWindowsHookEx(int idHook)
        {
            Start();
            lock (xLock)
            {
                OpenDisplay();
            }
            return new IntPtr(idHook);
        }

        public static bool UnhookWindowsHookEx(IntPtr hhk)
        {
            return true;
        }

        /// <summary>
        /// Types the keys (Windows virtual-key codes, each pressed or released) into the focused
        /// window; returns how many were typed, 0 when there is no X display.
        /// </summary>
        public static uint SendInput(short[] virtualKeys, bool[] keyUps)
        {
            lock (xLock)
            {
                if (!OpenDisplay())
                {
                    return 0;
                }
                if (IsOwnWindow(FocusedWindow()) && lastForeignFocus != IntPtr.Zero)
                {
                    XSetInputFocus(display, lastForeignFocus, RevertToParent, IntPtr.Zero);
                }
                uint typed = 0;
                for (int i = 0; i < virtualKeys.Length; i++)
                {
                    byte keycode = XKeysymToKeycode(display, new IntPtr(KeySym(virtualKeys[i])));
                    if (keycode != 0 && XTestFakeKeyEvent(display, keycode, keyUps[i] ? 0 : 1, IntPtr.Zero) != 0)
                    {
                        typed++;
                    }
                }
                XFlush(display);
                return typed;
            }
        }

        /// <summary>
        /// The active form of this process, or zero.
        /// </summary>
        public static IntPtr GetForegroundWindow()
        {
            Form form = Form.ActiveForm;
            return form == null ? IntPtr.Zero : form.Handle;
        }

        /// <summary>
        /// The owner of a form of this process (GWL_HWNDPARENT), or zero.
        /// </summary>
        public static IntPtr GetOwner(IntPtr hWnd)
        {
            Form form = Control.FromHandle(hWnd) as Form;
            return form == null || form.Owner == null ? IntPtr.Zero : form.Owner.Handle;
        }

        #region X 键盘输入
        private const int RevertToParent = 2;
        private const long PointerRoot = 1;
        private static readonly object xLock = new object();
        private static IntPtr display;
        private static IntPtr lastForeignFocus;

        [DllImport("libX11.so.6")]
        private static extern IntPtr XOpenDisplay(string name);

        [DllImport("libX11.so.6")]
        private static extern int XGetInputFocus(IntPtr display, out IntPtr focus, out int revertTo);

        [DllImport("libX11.so.6")]
        private static extern int XSetInputFocus(IntPtr display, IntPtr focus, int revertTo, IntPtr time);

        [DllImport("libX11.so.6")]
        private static extern IntPtr XDefaultRootWindow(IntPtr display);

        [DllImport("libX11.so.6")]
        private static extern bool XQueryPointer(IntPtr display, IntPtr window, out IntPtr root, out IntPtr child, out int rootX, out int rootY, out int x, out int y, out uint mask);

        [DllImport("libX11.so.6")]
        private static extern int XQueryTree(IntPtr display, IntPtr window, out IntPtr root, out IntPtr parent, out IntPtr children, out uint count);

        [DllImport("libX11.so.6")]
        private static extern int XFree(IntPtr data);

        [DllImport("libX11.so.6")]
        private static extern byte XKeysymToKeycode(IntPtr display, IntPtr keysym);

        [DllImport("libX11.so.6")]
        private static extern int XFlush(IntPtr display);

        [DllImport("libXtst.so.6")]
        private static extern int XTestFakeKeyEvent(IntPtr display, uint keycode, int isPress, IntPtr delay);

        /// <summary>
        /// Opens this process's own connection to the display once, and starts watching which window
        /// of another process has the input focus.
        /// </summary>
        private static bool OpenDisplay()
        {
            if (display != IntPtr.Zero)
            {
                return true;
            }
            try
            {
                display = XOpenDisplay(null);
            }
            catch (DllNotFoundException)
            {
                return false;
            }
            if (display == IntPtr.Zero)
            {
                return false;
            }
            Thread watcher = new Thread(WatchFocus);
            watcher.IsBackground = true;
            watcher.Name = "user32 stand-in focus";
            watcher.Start();
            return true;
        }

        private static void WatchFocus()
        {
            while (true)
            {
                lock (xLock)
                {
                    IntPtr focus = FocusedWindow();
                    if (focus != IntPtr.Zero && !IsOwnWindow(focus))
                    {
                        lastForeignFocus = focus;
                    }
                }
                Thread.Sleep(50);
            }
        }

        /// <summary>
        /// The window that keys go to: the focus window, or with the focus following the pointer
        /// (no window manager sets one) or on the root window (where it goes back when the window
        /// that held it closes) the top-level window under the pointer; zero when none.
        /// </summary>
        private static IntPtr FocusedWindow()
        {
            IntPtr focus;
            int revert;
            XGetInputFocus(display, out focus, out revert);
            if ((long)focus == PointerRoot || focus == XDefaultRootWindow(display))
            {
                IntPtr root, child;
                int rootX, rootY, x, y;
                uint mask;
                XQueryPointer(display, XDefaultRootWindow(display), out root, out child, out rootX, out rootY, out x, out y, out mask);
                focus = child;
            }
            return (long)focus > PointerRoot ? focus : IntPtr.Zero;
        }

        /// <summary>
        /// A top-level window of this process: a form's handle (Mono's handles are X windows) or
        /// the frame window that holds it.
        /// </summary>
        private static bool IsOwnWindow(IntPtr window)
        {
            if ((long)window <= PointerRoot)
            {
                return false;
            }
            foreach (Form form in OpenForms())
            {
                if (form != null && form.IsHandleCreated)
                {
                    IntPtr handle = form.Handle;
                    IntPtr root, parent, children;
                    uint count;
                    if (handle == window)
                    {
                        return true;
                    }
                    if (XQueryTree(display, handle, out root, out parent, out children, out count) != 0)
                    {
                        if (children != IntPtr.Zero)
                        {
                            XFree(children);
                        }
                        if (parent == window)
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// The X keysym of a Windows virtual-key code. Letters and top-row digits are their own
        /// characters; the keypad's digits and signs type the same characters as the main keys.
        /// </summary>
        private static int KeySym(short vk)
        {
            if ((vk >= 0x30 && vk <= 0x39) || (vk >= 0x41 && vk <= 0x5A) || vk == 0x20)
            {
                return vk;
            }
            if (vk >= 0x60 && vk <= 0x69)
            {
                return '0' + vk - 0x60;
            }
            if (vk >= 0x70 && vk <= 0x7B)
            {
                return 0xFFBE + vk - 0x70;
            }
            switch (vk)
            {
                case 0x08: return 0xFF08;   // Back
                case 0x09: return 0xFF09;   // Tab
                case 0x0D: return 0xFF0D;   // Return
                case 0x10: return 0xFFE1;   // Shift
                case 0x11: return 0xFFE3;   // Control
                case 0x12: return 0xFFE9;   // Alt
                case 0x13: return 0xFF13;   // Pause
                case 0x14: return 0xFFE5;   // Caps Lock
                case 0x1B: return 0xFF1B;   // Escape
                case 0x21: return 0xFF55;   // Page Up
                case 0x22: return 0xFF56;   // Page Down
                case 0x23: return 0xFF57;   // End
                case 0x24: return 0xFF50;   // Home
                case 0x25: return 0xFF51;   // Left
                case 0x26: return 0xFF52;   // Up
                case 0x27: return 0xFF53;   // Right
                case 0x28: return 0xFF54;   // Down
                case 0x2C: return 0xFF61;   // Print Screen
                case 0x2D: return 0xFF63;   // Insert
                case 0x2E: return 0xFFFF;   // Delete
                case 0x5B: return 0xFFEB;   // Windows key
                case 0x5D: return 0xFF67;   // Menu
                case 0x6A: return '*';
                case 0x6B: return '+';
                case 0x6D: return '-';
                case 0x6E: return '.';
                case 0x6F: return '/';
                case 0x90: return 0xFF7F;   // Num Lock
                case 0x91: return 0xFF14;   // Scroll Lock
                case 0xBA: return ';';
                case 0xBB: return '=';
                case 0xBC: return ',';
                case 0xBD: return '-';
                case 0xBE: return '.';
                case 0xBF: return '/';
                case 0xC0: return '`';
                case 0xDB: return '[';
                case 0xDC: return '\\';
                case 0xDD: return ']';
                case 0xDE: return '\'';
                default: return 0;
            }
        }
        #endregion

        #region 本进程的窗口
        private static Form[] OpenForms()
        {
            try
            {
                Form[] forms = new Form[Application.OpenForms.Count];
                ((ICollection)Application.OpenForms).CopyTo(forms, 0);
                return forms;
            }
            catch (ArgumentException)
            {
                return new Form[0];
            }
        }

        private static string FindLocal(string caption)
        {
            foreach (Form form in OpenForms())
            {
                if (form != null && form.IsHandleCreated)
                {
                    Form f = form;
                    string hwnd = OnWindowThread(f, () => f.Text == caption ? ((long)f.Handle).ToString() : null);
                    if (hwnd != null)
                    {
                        return hwnd;
                    }
                }
            }
            return null;
        }

        private static string VisibleLocal(int hWnd)
        {
            Control control = Control.FromHandle(new IntPtr(hWnd));
            return control == null ? null : OnWindowThread(control, () => control.Visible ? "1" : "0");
        }

        private static string CopyDataLocal(int hWnd, int wParam, IntPtr dwData, string data)
        {
            Control control = Control.FromHandle(new IntPtr(hWnd));
            if (control == null)
            {
                return null;
            }
            return OnWindowThread(control, () =>
            {
                // COPYDATASTRUCT: dwData (ULONG_PTR), cbData (DWORD), lpData (pointer), each field at
                // its natural alignment.
                byte[] bytes = Encoding.UTF8.GetBytes((data ?? string.Empty) + "\0");
                IntPtr lpData = Marshal.AllocHGlobal(bytes.Length);
                IntPtr cds = Marshal.AllocHGlobal(3 * IntPtr.Size);
                try
                {
                    Marshal.Copy(bytes, 0, lpData, bytes.Length);
                    Marshal.WriteIntPtr(cds, 0, dwData);
                    Marshal.WriteInt32(cds, IntPtr.Size, bytes.Length);
                    Marshal.WriteIntPtr(cds, 2 * IntPtr.Size, lpData);
                    object[] args = { Message.Create(control.Handle, WM_COPYDATA, new IntPtr(wParam), cds) };
                    wndProc.Invoke(control, args);
                    return ((long)((Message)args[0]).Result).ToString();
                }
                finally
                {
                    Marshal.FreeHGlobal(cds);
                    Marshal.FreeHGlobal(lpData);
                }
            });
        }

        private static string OnWindowThread(Control control, Func<string> action)
        {
            try
            {
                return control.InvokeRequired ? (string)control.Invoke(action) : action();
            }
            catch (ObjectDisposedException)
            {
                return null;
            }
        }
        #endregion

        #region 进程之间
        private static void Start()
        {
            lock (startLock)
            {
                if (listener != null)
                {
                    return;
                }
                listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();
                Directory.CreateDirectory(hostDir);
                string file = Path.Combine(hostDir, ownId.ToString());
                File.WriteAllText(file, ((IPEndPoint)listener.LocalEndpoint).Port.ToString());
                AppDomain.CurrentDomain.ProcessExit += delegate { File.Delete(file); };
                Thread thread = new Thread(Serve);
                thread.IsBackground = true;
                thread.Name = "user32 stand-in";
                thread.Start();
            }
        }

        private static void Serve()
        {
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                ThreadPool.QueueUserWorkItem(delegate { Answer(client); });
            }
        }

        private static void Answer(TcpClient client)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    string request = new StreamReader(stream, Encoding.UTF8).ReadLine();
                    string[] f = request.Split('\t');
                    string answer = null;
                    switch (f[0])
                    {
                        case "FIND":
                            answer = FindLocal(f[1]);
                            break;
                        case "VISIBLE":
                            answer = VisibleLocal(int.Parse(f[1]));
                            break;
                        case "COPYDATA":
                            answer = CopyDataLocal(int.Parse(f[1]), int.Parse(f[2]), new IntPtr(long.Parse(f[3])),
                                Encoding.UTF8.GetString(Convert.FromBase64String(f[4])));
                            break;
                    }
                    byte[] reply = Encoding.UTF8.GetBytes((answer ?? string.Empty) + "\n");
                    stream.Write(reply, 0, reply.Length);
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine("user32 stand-in: " + ex);
                }
            }
        }

        /// <summary>
        /// The answer of this process when it has one, else the first answer of another process.
        /// </summary>
        private static string Ask(string request, string localAnswer)
        {
            if (localAnswer != null)
            {
                return localAnswer;
            }
            foreach (string file in Directory.GetFiles(hostDir))
            {
                int id;
                if (int.TryParse(Path.GetFileName(file), out id) && id != ownId)
                {
                    string answer = AskHost(file, request);
                    if (!string.IsNullOrEmpty(answer))
                    {
                        return answer;
                    }
                }
            }
            return null;
        }

        private static string AskHost(string file, string request)
        {
            int port;
            try
            {
                port = int.Parse(File.ReadAllText(file));
            }
            catch (Exception ex) when (ex is IOException || ex is FormatException)
            {
                return null;
            }
            try
            {
                using (TcpClient client = new TcpClient())
                {
                    client.Connect(IPAddress.Loopback, port);
                    NetworkStream stream = client.GetStream();
                    byte[] bytes = Encoding.UTF8.GetBytes(request + "\n");
                    stream.Write(bytes, 0, bytes.Length);
                    return new StreamReader(stream, Encoding.UTF8).ReadLine();
                }
            }
            catch (SocketException)
            {
                // Nobody listens there any more: the process has ended without removing its file.
                File.Delete(file);
                return null;
            }
        }

        private static string DisplayName()
        {
            string display = Environment.GetEnvironmentVariable("DISPLAY") ?? string.Empty;
            StringBuilder name = new StringBuilder();
            foreach (char c in display)
            {
                name.Append(char.IsLetterOrDigit(c) ? c : '-');
            }
            return name.ToString();
        }
        #endregion
    }
}
