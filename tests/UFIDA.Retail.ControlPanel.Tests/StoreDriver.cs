using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel.Tests
{
    /// <summary>
    /// Runs bin/UFIDA.Retail.ControlPanel.exe in an application domain of its own (its config file
    /// is the program's) and plays a user in it: it answers each window as it comes up, the newest
    /// first. Message boxes get Yes (or OK); the login is tried with SYSTEM and a wrong password,
    /// with an unknown name and no password, then with SYSTEM and the empty password, which asks
    /// for a new one, then with the new one; the main window's menu is read, a screen opened from
    /// it (each of the given screens in turn, "Esc" pressing the open screen's exit key; a screen that
    /// comes up as a window of its own is noted and closed), and the window closed. Asked to, it clicks
    /// the login's remember text (记住操作员和密码) before the first try.
    /// </summary>
    public class StoreDriver : MarshalByRefObject
    {
        private const string NewPassword = "Store#1";

        private readonly StringBuilder log = new StringBuilder();
        private readonly List<string> menu = new List<string>();
        private string[] screens;
        private bool remember;
        private int loginStep;
        private bool mainWindowDone;
        private volatile bool stopped;
        private volatile bool pending;
        private bool closing;
        private Form main;
        private readonly List<object> seenTabs = new List<object>();

        public bool Exited { get; private set; }

        public string LogText
        {
            get { lock (log) { return log.ToString(); } }
        }

        public string[] Menu
        {
            get { lock (log) { return menu.ToArray(); } }
        }

        public static StoreDriver Run(string[] screenTitles, TimeSpan timeout, bool remember = false)
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            AppDomainSetup setup = new AppDomainSetup();
            setup.ApplicationBase = bin;
            setup.ConfigurationFile = Path.Combine(bin, "UFIDA.Retail.ControlPanel.exe.config");
            AppDomain domain = AppDomain.CreateDomain("store program", null, setup);
            StoreDriver driver = (StoreDriver)domain.CreateInstanceFromAndUnwrap(typeof(StoreDriver).Assembly.Location, typeof(StoreDriver).FullName);
            driver.Start(screenTitles, remember);

            Thread program = new Thread(() =>
            {
                domain.ExecuteAssembly(Path.Combine(bin, "UFIDA.Retail.ControlPanel.exe"));
                driver.Exited = true;
            });
            program.SetApartmentState(ApartmentState.STA);
            program.IsBackground = true;
            // The program runs in bin/, as the README starts it and as its own restart starts it again.
            string folder = Environment.CurrentDirectory;
            Environment.CurrentDirectory = bin;
            try
            {
                program.Start();
                program.Join(timeout);
            }
            finally
            {
                Environment.CurrentDirectory = folder;
            }
            driver.Stop();
            return driver;
        }

        public void Start(string[] screenTitles, bool rememberOperator)
        {
            screens = screenTitles;
            remember = rememberOperator;
            Thread watcher = new Thread(Watch);
            watcher.IsBackground = true;
            watcher.Start();
        }

        public void Stop()
        {
            stopped = true;
        }

        private void Note(string text)
        {
            lock (log)
            {
                log.AppendLine(text);
            }
        }

        private void Watch()
        {
            while (!stopped)
            {
                Thread.Sleep(500);
                try
                {
                    List<Form> forms = new List<Form>();
                    foreach (Form form in Application.OpenForms)
                    {
                        forms.Add(form);
                    }
                    // The newest visible window is the one waiting for the user.
                    for (int i = forms.Count - 1; i >= 0; i--)
                    {
                        Form form = forms[i];
                        if (form.IsHandleCreated && form.Visible)
                        {
                            // Asynchronous: answering may open a modal window, which the next
                            // round answers from inside its message loop.
                            if (!pending)
                            {
                                pending = true;
                                form.BeginInvoke(new MethodInvoker(delegate { pending = false; Answer(form); }));
                            }
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Note("watch: " + ex.Message);
                }
            }
        }

        private void Answer(Form form)
        {
            switch (form.GetType().Name)
            {
                case "MessageBoxForm":
                    Note("box: " + Field(form, "msgbox_text"));
                    NoteNewTabs();
                    MessageBoxButtons buttons = (MessageBoxButtons)Field(form, "msgbox_buttons");
                    bool question = buttons == MessageBoxButtons.YesNo || buttons == MessageBoxButtons.YesNoCancel;
                    if (question && !closing && Environment.StackTrace.Contains("MainWindow_Closing"))
                    {
                        // The program is being ended by something else than the user (Mono ends
                        // the application when a window's Load fails): the user stays.
                        Note("exit refused");
                        form.DialogResult = DialogResult.No;
                        break;
                    }
                    form.DialogResult = question ? DialogResult.Yes : DialogResult.OK;
                    break;
                case "ThreadExceptionDialog":
                    // An exception a screen did not handle: noted, and the program goes on.
                    Note("exception: " + ((Exception)Field(form, "e")).Message);
                    form.DialogResult = DialogResult.Ignore;
                    break;
                case "LoginPage":
                    Login(form);
                    break;
                case "FrmNewLogin":
                    TouchLogin(form);
                    break;
                case "frmChangePwd":
                    Note("change password for " + Field(form, "operName"));
                    ((TextBox)Field(form, "txtNewPwd")).Text = NewPassword;
                    ((TextBox)Field(form, "txtConfirmPwd")).Text = NewPassword;
                    ((Button)Field(form, "btnOK")).PerformClick();
                    break;
                case "MainWindow":
                    if (!mainWindowDone)
                    {
                        mainWindowDone = true;
                        UseMainWindow(form);
                    }
                    break;
                default:
                    // A screen's own window (a dialog or a window of its own): noted and closed.
                    if (mainWindowDone && form.TopLevel)
                    {
                        Note("window " + form.GetType().FullName);
                        form.Close();
                    }
                    break;
            }
        }

        private void Login(Form loginPage)
        {
            string[][] tries = new string[][]
            {
                new string[] { "SYSTEM", "x" },
                new string[] { "NOBODY", "" },
                new string[] { "SYSTEM", "" },
                new string[] { "SYSTEM", NewPassword },
            };
            if (loginStep > 0)
            {
                // Still on the login page after a try: that try was refused.
                Note("login " + tries[loginStep - 1][0] + "/" + tries[loginStep - 1][1] + " refused");
            }
            if (loginStep >= tries.Length)
            {
                Stop();
                return;
            }
            if (loginStep == 0)
            {
                Note("login button " + ((Control)Field(loginPage, "LoginButton")).Text.Trim());
                // An empty row shows its hint, drawn in the font the row was given for it.
                TextBox hinted = TextBoxOf(Field(loginPage, "RowOperator"));
                Note("operator hint " + Field(hinted, "watermarkContent") + (Field(hinted, "watermarkFont") == null ? " without a font" : ""));
                if (remember)
                {
                    // The operator as the start left it; a click on the remember text ticks or unticks its box.
                    TextBox box = (TextBox)Field(Field(loginPage, "RowOperator"), "RowRememberMeTextBox");
                    Note("operator row " + hinted.Text + ", remember " + (box.Width > 0 ? box.Text : "0 px wide"));
                    Call(box, "OnMouseClick", new MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0));
                }
            }
            string[] attempt = tries[loginStep++];
            // The operator is picked (its row is not typed into); Tab goes on to the password row,
            // and Return there logs in, as a user's keys go.
            Call(Field(loginPage, "RowOperator"), "SetText", attempt[0]);
            Press(Field(loginPage, "RowOperator"), Keys.Tab);
            TextBoxOf(Field(loginPage, "RowPassword")).Text = attempt[1];
            Note("login " + attempt[0] + "/" + attempt[1]);
            Press(Field(loginPage, "CurrentControlSelected"), Keys.Return);
        }

        /// <summary>
        /// The touch login (Setting IsTouchPanel): the captions are noted with the box each stands over,
        /// SYSTEM's button is tapped and the password typed: a wrong one, the empty one, the new one.
        /// </summary>
        private void TouchLogin(Form login)
        {
            string[] passwords = { "x", "", NewPassword };
            if (loginStep == 0)
            {
                foreach (string caption in new string[] { "label3", "label4" })
                {
                    Note("caption " + ((Control)Field(login, caption)).Text + " over " + Below(login, (Control)Field(login, caption)));
                }
            }
            else
            {
                Note("login SYSTEM/" + passwords[loginStep - 1] + " refused");
            }
            if (loginStep >= passwords.Length)
            {
                Stop();
                return;
            }
            string password = passwords[loginStep++];
            foreach (Button button in ((Control)Field(login, "flowLayoutPanel1")).Controls)
            {
                if (button.Text == "SYSTEM")
                {
                    button.PerformClick();
                }
            }
            ((Control)Field(login, "txtPwd")).Text = password;
            Note("login SYSTEM/" + password);
            ((Button)Field(login, "btnLogin")).PerformClick();
        }

        /// <summary>The name of the box nearest below a caption on the form's screen.</summary>
        private static string Below(Form form, Control caption)
        {
            Rectangle at = caption.RectangleToScreen(caption.ClientRectangle);
            string nearest = null;
            int distance = int.MaxValue;
            foreach (string name in new string[] { "gpSquad", "flowLayoutPanel1", "txtPwd", "panelLanguage" })
            {
                Control box = (Control)Field(form, name);
                Rectangle boxAt = box.RectangleToScreen(box.ClientRectangle);
                if (boxAt.Top >= at.Top && boxAt.Top - at.Top < distance)
                {
                    distance = boxAt.Top - at.Top;
                    nearest = name;
                }
            }
            return nearest;
        }

        private static TextBox TextBoxOf(object row)
        {
            object input = Field(row, "RowName");
            return (TextBox)input.GetType().GetProperty("RowNameTextBox").GetValue(input, null);
        }

        /// <summary>A key pressed in a login row's text box, handled as the program handles a key.</summary>
        private static void Press(object row, Keys key)
        {
            TextBox box = TextBoxOf(row);
            Message message = Message.Create(box.Handle, 0x100, (IntPtr)key, IntPtr.Zero);
            box.PreProcessMessage(ref message);
        }

        private void UseMainWindow(Form mainWindow)
        {
            Note("main window");
            lock (log)
            {
                menu.AddRange((string[])mainWindow.GetType().GetMethod("GetAllMenuNameList").Invoke(mainWindow, null));
            }
            main = mainWindow;
            foreach (string screen in screens)
            {
                if (screen == "Esc")
                {
                    // The selected screen's own exit key (退出), as a user presses it there.
                    Note("key Esc");
                    Form page = (Form)mainWindow.GetType().GetMethod("GetSelectedPageForm").Invoke(mainWindow, null);
                    typeof(Form).GetMethod("ProcessCmdKey", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(page, new object[] { new Message(), Keys.Escape });
                    continue;
                }
                Note("menu " + screen);
                mainWindow.GetType().GetMethod("RunMenu").Invoke(mainWindow, new object[] { screen });
                NoteNewTabs();
            }
            closing = true;
            mainWindow.Close();
        }

        /// <summary>
        /// Notes the tabs the main window opened since the last call, with their screens' classes
        /// (also while a screen shows a message: a data exchange tab closes itself after one).
        /// </summary>
        private void NoteNewTabs()
        {
            if (main == null)
            {
                return;
            }
            object tabs = Field(main, "mainTabControl");
            foreach (object page in (IEnumerable)tabs.GetType().GetProperty("TabPages").GetValue(tabs, null))
            {
                if (!seenTabs.Contains(page))
                {
                    seenTabs.Add(page);
                    object control = page.GetType().GetProperty("Control").GetValue(page, null);
                    Note("tab " + page.GetType().GetProperty("Title").GetValue(page, null) + " " + (control == null ? "" : control.GetType().FullName));
                }
            }
        }

        private static object Field(object target, string name)
        {
            for (Type type = target.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
                if (field != null)
                {
                    return field.GetValue(target);
                }
            }
            throw new MissingFieldException(target.GetType().Name, name);
        }

        private static void Call(object target, string name, params object[] args)
        {
            for (Type type = target.GetType(); type != null; type = type.BaseType)
            {
                MethodInfo method = type.GetMethod(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
                if (method != null)
                {
                    method.Invoke(target, args);
                    return;
                }
            }
            throw new MissingMethodException(target.GetType().Name, name);
        }
    }
}
