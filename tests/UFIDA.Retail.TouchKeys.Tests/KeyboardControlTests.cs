using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace UFIDA.Retail.TouchKeys.Tests
{
    public class KeyboardControlTests
    {
        static KeyboardControlTests()
        {
            // CloseKeyboard runs cmd.exe, whose stand-in is in bin/: on PATH, as cmd.exe is on Windows.
            Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
        }

        // The keyboard program as the store program drives it: OpenKeyboard starts it and waits for its
        // window by caption, the commands reach it, a second open shows it again, CloseKeyboard ends it.
        [Fact]
        public void OpenHideShowAndCloseTheKeyboardProgram()
        {
            try
            {
                RunWithin(60, () => KeyboardControl.OpenKeyboard(100, 200, true, InputMode.Numeric));
                Assert.True(KeyboardControl.IsRunning());
                Assert.True(KeyboardControl.IsWindowVisible());

                KeyboardControl.Hide();
                Assert.False(KeyboardControl.IsWindowVisible());
                KeyboardControl.OpenKeyboard();
                Assert.True(KeyboardControl.IsWindowVisible());
            }
            finally
            {
                KeyboardControl.CloseKeyboard();
            }
            for (int i = 0; i < 50 && KeyboardControl.IsRunning(); i++)
            {
                Thread.Sleep(100);
            }
            Assert.False(KeyboardControl.IsRunning());
        }

        // A screen whose setting turns the keyboard off starts nothing.
        [Fact]
        public void OpenKeyboardDoesNothingWhenTheSettingIsOff()
        {
            KeyboardControl.OpenKeyboard(0, 0, false);
            Assert.False(KeyboardControl.IsRunning());
        }

        // A location given for the full keyboard stays; docking makes the bar at the bottom, and the
        // dock button brings the full keyboard back where it was.
        [Fact]
        public void LocationStaysAndDockingComesBack()
        {
            using (UFormKeyboard keyboard = new UFormKeyboard())
            {
                keyboard.Show();
                KeyboardControl.SetLocation(300, 200);
                Assert.Equal(new System.Drawing.Point(300, 200), keyboard.Location);

                KeyboardControl.SetPosition(KeyBoardPosition.Bottom);
                Assert.Equal(27, keyboard.Height);
                Assert.Equal(Screen.PrimaryScreen.WorkingArea.Height - 27, keyboard.Top);

                ((Button)keyboard.Controls.Find("btnTitle", true)[0]).PerformClick();
                Assert.Equal(KeyBoardPosition.Center, keyboard.FormPosition);
                Assert.Equal(new System.Drawing.Point(300, 200), keyboard.Location);
                Assert.Equal(UFormKeyboard.FORM_HEIGHT, keyboard.Height);
            }
        }

        // Keys pressed on the keyboard type into the focused field of the window in front (under X, through XTest).
        [Fact]
        public void KeysTypeIntoTheFocusedField()
        {
            using (Form host = new Form())
            using (UFormKeyboard keyboard = new UFormKeyboard())
            {
                TextBox field = new TextBox();
                host.Controls.Add(field);
                host.StartPosition = FormStartPosition.Manual;
                host.Bounds = new System.Drawing.Rectangle(0, 0, 300, 100);
                host.Show();
                keyboard.Show();
                KeyboardControl.SetLocation(0, 150);
                Application.DoEvents();
                // The cashier clicks into the field (the pointer and the button through XTest, as a mouse would).
                IntPtr display = XOpenDisplay(null);
                System.Drawing.Point point = field.PointToScreen(new System.Drawing.Point(5, 5));
                XTestFakeMotionEvent(display, -1, point.X, point.Y, IntPtr.Zero);
                XTestFakeButtonEvent(display, 1, 1, IntPtr.Zero);
                XTestFakeButtonEvent(display, 1, 0, IntPtr.Zero);
                XFlush(display);
                for (int i = 0; i < 100 && !field.Focused; i++)
                {
                    Application.DoEvents();
                    Thread.Sleep(20);
                }
                if (!field.Focused)
                {
                    // After the keyboard program's test the click is at times not taken (no window manager): the field is focused as the click would.
                    host.Activate();
                    field.Focus();
                }
                KeyboardControl.SetInputMode(InputMode.Numeric);
                ((Button)keyboard.Controls.Find("btnNum1", true)[0]).PerformClick();
                ((Button)keyboard.Controls.Find("btnNum2", true)[0]).PerformClick();
                for (int i = 0; i < 100 && field.Text != "12"; i++)
                {
                    Application.DoEvents();
                    Thread.Sleep(20);
                }
                Assert.Equal("12", field.Text);
            }
        }

        // The keyboard program's keys, tapped, type into the field of the other program clicked last, also when the
        // focus was left on the root window (as the touch login leaves it when it closes).
        [Fact]
        public void TappedKeysOfTheKeyboardProgramTypeIntoTheFieldClickedLast()
        {
            using (Form host = new Form())
            using (UFormKeyboard layout = new UFormKeyboard { ShowTitle = true, InputMode = InputMode.Numeric })
            {
                TextBox field = new TextBox();
                host.Controls.Add(field);
                host.StartPosition = FormStartPosition.Manual;
                host.Bounds = new System.Drawing.Rectangle(0, 0, 300, 100);
                try
                {
                    RunWithin(60, () => KeyboardControl.OpenKeyboard(0, 150, true, InputMode.Numeric));
                    host.Show();
                    IntPtr display = XOpenDisplay(null);
                    XSetInputFocus(display, XDefaultRootWindow(display), 2, IntPtr.Zero);
                    Click(display, field.PointToScreen(new System.Drawing.Point(5, 5)));
                    for (int i = 0; i < 100 && !field.Focused; i++)
                    {
                        Application.DoEvents();
                        Thread.Sleep(20);
                    }
                    // A tap's pause, in which the keyboard program sees where the focus went.
                    Thread.Sleep(300);
                    // The key 1 where the keyboard program, laid out as this one, shows it.
                    Control key = layout.Controls.Find("btnNum1", true)[0];
                    System.Drawing.Point point = new System.Drawing.Point(key.Width / 2, 150 + key.Height / 2);
                    for (Control c = key; c != layout; c = c.Parent)
                    {
                        point.Offset(c.Location);
                    }
                    Click(display, point);
                    for (int i = 0; i < 100 && field.Text != "1"; i++)
                    {
                        Application.DoEvents();
                        Thread.Sleep(20);
                    }
                    Assert.Equal("1", field.Text);
                }
                finally
                {
                    KeyboardControl.CloseKeyboard();
                }
            }
        }

        private static void Click(IntPtr display, System.Drawing.Point point)
        {
            XTestFakeMotionEvent(display, -1, point.X, point.Y, IntPtr.Zero);
            XTestFakeButtonEvent(display, 1, 1, IntPtr.Zero);
            XTestFakeButtonEvent(display, 1, 0, IntPtr.Zero);
            XFlush(display);
        }

        // The mode key of the numeric pad goes back to the letters, at the full width, and names that mode.
        [Fact]
        public void ModeKeySwitchesBetweenDigitsAndLetters()
        {
            using (UFormKeyboard keyboard = new UFormKeyboard())
            {
                keyboard.Show();
                KeyboardControl.SetInputMode(InputMode.Numeric);
                Assert.Equal(UFormKeyboard.NUM_FORM_WIDTH, keyboard.Width);
                Assert.True(keyboard.Controls.Find("palNum", true)[0].Visible);

                ((Button)keyboard.Controls.Find("btnNumMode", true)[0]).PerformClick();
                Assert.Equal(InputMode.English, keyboard.InputMode);
                Assert.Equal(UFormKeyboard.FORM_WIDTH, keyboard.Width);
                Assert.False(keyboard.Controls.Find("palNum", true)[0].Visible);
                // The mode key names the letters' mode it is in.
                Assert.Equal("英文", keyboard.Controls.Find("btnMode", true)[0].Text);
            }
        }

        [DllImport("libX11.so.6")]
        private static extern IntPtr XOpenDisplay(string name);

        [DllImport("libX11.so.6")]
        private static extern int XFlush(IntPtr display);

        [DllImport("libX11.so.6")]
        private static extern IntPtr XDefaultRootWindow(IntPtr display);

        [DllImport("libX11.so.6")]
        private static extern int XSetInputFocus(IntPtr display, IntPtr focus, int revertTo, IntPtr time);

        [DllImport("libXtst.so.6")]
        private static extern int XTestFakeMotionEvent(IntPtr display, int screen, int x, int y, IntPtr delay);

        [DllImport("libXtst.so.6")]
        private static extern int XTestFakeButtonEvent(IntPtr display, uint button, int isPress, IntPtr delay);

        private static void RunWithin(int seconds, ThreadStart action)
        {
            Exception error = null;
            Thread thread = new Thread(() =>
            {
                try
                {
                    action();
                }
                catch (Exception ex)
                {
                    error = ex;
                }
            });
            thread.IsBackground = true;
            thread.Start();
            Assert.True(thread.Join(TimeSpan.FromSeconds(seconds)), "the keyboard's window did not appear");
            if (error != null)
            {
                throw error;
            }
        }
    }
}
