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
// Global input hooks and SendInput have nothing to attach to here: SetWindowsHookEx returns a handle
// that never calls back, and SendInput accepts the input without typing it anywhere.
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

        public static IntPtr SetWindowsHookEx(int idHook)
        {
            Start();
            return new IntPtr(idHook);
        }

        public static bool UnhookWindowsHookEx(IntPtr hhk)
        {
            return true;
        }

        public static uint SendInput(uint nInputs)
        {
            return nInputs;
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

        #region 本进程的窗口
        private static string FindLocal(string caption)
        {
            Form[] forms;
            try
            {
                forms = new Form[Application.OpenForms.Count];
                ((ICollection)Application.OpenForms).CopyTo(forms, 0);
            }
            catch (ArgumentException)
            {
                return null;
            }
            foreach (Form form in forms)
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
