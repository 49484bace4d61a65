/*
 * Drives an on-screen touch keyboard form that types into other windows by injecting key presses
 * with SendInput and mirrors the physical keyboard's state through global hook callbacks. Button
 * clicks flow from SendKeyCommand into SendKeyDown/SendKeyUp, while key-hook events feed
 * SetButtonStatus to keep button highlights in step. Other processes control the form by sending
 * copy-data text commands, which DefWndProc parses to change visibility, position, input mode,
 * culture and the list of registered owner handles. ActiveTimer then polls the foreground window
 * and shows the keyboard only while a registered window, or one it is owned by, is active.
 * Position is clamped in AnimalForm on every move, so centred and bottom-docked layouts keep their
 * own saved locations.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.HookEx;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.Components;
using System.Runtime.InteropServices;
using System.Threading;

namespace UFIDA.Retail.TouchKeys
{
    public partial class UFormKeyboard : Form
    {
        #region 按钮处理

        /// <summary>
        /// Highlights the buttons matching a hooked key on whichever panel is showing, numeric or
        /// full. Keys in specialVKButtonsMap act as latches: only the key-up toggles the first
        /// mapped button, so a press-and-release flips its highlight once. Every other key is
        /// highlighted on down and cleared on up. If no button on the panel matches the key,
        /// nothing changes and SetButtonText is not called.
        /// </summary>
        private void SetButtonStatus(KeyExEventArgs args, bool isDown)
        {
            //主要是用于点击软键盘中的特殊按钮时，那么此按钮要改变显示文本
            IList<UButton> btnList = FindButtonList(this.palNum.Visible ? this.palNum : this.palKey, args);
            if (btnList.Count <= 0)
                return;
            // The key value is narrowed to short because the button maps are keyed by short
            // virtual-key codes.
            short key = (short)args.KeyValue;
            if (specialVKButtonsMap.ContainsKey(key))
            {
                if (!isDown)
                {
                    UButton btn = specialVKButtonsMap[key][0];
                    btn.IsHightLight = !btn.IsHightLight;
                }
            }
            else
            {
                foreach (UButton item in btnList)
                {
                    item.IsHightLight = isDown;
                }
            }

            this.SetButtonText();
        }

        /// <summary>
        /// Called after every highlight change in SetButtonStatus; it has no body, so highlight
        /// changes alter no button text.
        /// </summary>
        private void SetButtonText()
        {
        }

        /// <summary>
        /// Turns a touch-button press into injected input. For keys in combinationVKButtonsMap the
        /// button's highlight stands for "held": an unhighlighted button sends only key-down, and a
        /// highlighted one sends only key-up. This lets such a key stay pressed across later taps.
        /// Any other key is sent as a full down-then-up pair.
        /// </summary>
        private void SendKeyCommand(UButton keyButton)
        {
            short btnCode = keyButton.VKCode;
            //大小写处理
            if (combinationVKButtonsMap.ContainsKey(btnCode))
            {
                if (keyButton.IsHightLight)
                {
                    this.SendKeyUp(btnCode);
                }
                else
                {
                    this.SendKeyDown(btnCode);
                }
                return;
            }
            // Down must come before up, or the target window sees a release with no matching
            // press.
            this.SendKeyDown(btnCode);
            this.SendKeyUp(btnCode);
        }

        /// <summary>
        /// Injects one keyboard key-down for the given virtual-key code, stamped with the current
        /// tick count.
        /// </summary>
        private void SendKeyDown(short key)
        {
            Input[] inputs = new Input[] { 
                new Input(){type = 1, ki = {wVk=key,time = NativeMethods.GetTickCount() }} };

            // SendInput returns how many events it inserted. A result below the array length means
            // the input was not delivered, so the last Win32 error is raised as a Win32Exception
            // to the caller.
            if (NativeMethods.SendInput((uint)inputs.Length, inputs, Marshal.SizeOf(inputs[0])) < inputs.Length)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Same as SendKeyDown except that the key-up flag is set, so the event is a key release.
        /// </summary>
        private void SendKeyUp(short key)
        {
            Input[] inputs = new Input[] { 
                new Input(){type = 1, ki = {wVk=key,dwFlags = KeyboardConstaint.KEYEVENTF_KEYUP, time = NativeMethods.GetTickCount()}}};

            if (NativeMethods.SendInput((uint)inputs.Length, inputs, Marshal.SizeOf(inputs[0])) < inputs.Length)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        #endregion

        #region 事件处理
        /// <summary>
        /// NumLock按键切换Textbox输入方式
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void HookOnGlobalKeyDown(Object sender, KeyExEventArgs e)
        {
            // Only NumLock changes the mode: if NumLock reads as off, the numeric layout is used,
            // and if it reads as on, the English layout is used. The capital button is then
            // refreshed to match.
            if (e.KeyCode == Keys.NumLock)
            {
                if (!Control.IsKeyLocked(Keys.NumLock))
                {
                    this.InputMode = TouchKeys.InputMode.Numeric;
                }
                else
                {
                    this.InputMode = TouchKeys.InputMode.English;
                }
                this.SetCapitalButtonStatus();
            }
        }

        private void HookOnGlobalKeyUp(Object sender, KeyExEventArgs e)
        {
        }

        /// <summary>
        /// GetKeyState sets its high bit while a key is held. Because the short is sign-extended, a
        /// held key reads, for example, as -127 (0xFF81), and -127 &amp; 0xFF80 gives 0xFF80, so
        /// the result is true. A key that is only toggled reads 1, and 1 &amp; 0xFF80 gives 0, so
        /// the result is false.
        /// </summary>
        private bool IsCommonKeyOn(short key)
        {
            short keyState = NativeMethods.GetKeyState(key);
            return (keyState & 0xFF80) == 0xFF80;
        }

        /// <summary>
        /// Tests the low bit of GetKeyState, which is set while a toggle key such as Caps Lock is
        /// on, whether or not it is held.
        /// </summary>
        private bool IsSPactialKeyOn(short key)
        {
            short keyState = NativeMethods.GetKeyState(key);
            return (keyState & 1) == 1;
        }

        /// <summary>
        /// Global mouse hook that toggles an extended-style flag on the form. A left click on the
        /// title strip of the bottom-docked keyboard clears the flag and sends the form a focus
        /// message. Any other left click sets the flag again.
        /// </summary>
        private void HookOnMouseActivity(Object sener, MouseExEventArgs e)
        {
            Point p = e.Location;
            if (e.Button == MouseButtons.Left)
            {

                Rectangle Rect;
                Point q = this.Location;
                // The strip is in screen coordinates and skips the leftmost 130 pixels of the
                // form. Example: a form at (0,600), 800 wide, with a 30-pixel title gives x 130 to
                // 800 and y 600 to 630.
                Rect = new Rectangle(new Point(q.X + 130, this.Location.Y), new Size(this.Width - 130, this.palTitle.Height));
                if (this.FormPosition == KeyBoardPosition.Bottom && this.palTitle.Visible && Rect.Contains(p))
                {
                    NativeMethods.SetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE, (int)NativeMethods.GetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE) & ~KeyboardConstaint.WS_DISABLED);
                    NativeMethods.SendMessage(this.Handle, KeyboardConstaint.WM_SETFOCUS, IntPtr.Zero, IntPtr.Zero);
                }
                else
                {
                    NativeMethods.SetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE, (int)NativeMethods.GetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE) | KeyboardConstaint.WS_DISABLED);
                }

            }
        }

        private void AnimalForm()
        {
            // The full (centred) keyboard is kept inside rect horizontally, using the width of
            // the current mode, and never above the top edge. Example: rect.Width 1024, width 300,
            // Left 900 gives Left 724.
            if (this.formPosition == KeyBoardPosition.Center)
            {
                if ((this.Left + (this.inputMode == TouchKeys.InputMode.Numeric ? NUM_FORM_WIDTH : FORM_WIDTH)) > rect.Width)
                {
                    this.Left = (rect.Width - (this.inputMode == TouchKeys.InputMode.Numeric ? NUM_FORM_WIDTH : FORM_WIDTH));
                }
                else if (this.Left <= 0)
                {
                    this.Left = 0;
                }

                if (this.Top <= 0)
                {
                    this.Top = 0;
                }
            }
            else
            {
                // Docked at the bottom, the bar always snaps back to LastMinLocation.
                this.Location = LastMinLocation;
            }
            this.Refresh();
        }

        private void palTitle_MouseMove(object sender, MouseEventArgs e)
        {
            // Only a drag with the left button moves the form. Releasing capture first frees the
            // press so that the message sent next acts on the form itself.
            if (e.Button == MouseButtons.Left)
            {
                API.ReleaseCapture();
                API.SendMessage((int)this.Handle, 0xA1, 2, ref lParam);
            }
        }

        private void palTitle_MouseLeave(object sender, EventArgs e)
        {
            // The click handler ignores its arguments, so null is passed for the mouse data.
            if (this.FormPosition == KeyBoardPosition.Bottom)
            {
                this.palTitle_MouseClick(sender, null);
            }
        }

        /// <summary>
        /// Mirrors MouseLeave: the click handler is reached on hover when centred and on leave when
        /// docked at the bottom.
        /// </summary>
        private void palTitle_MouseHover(object sender, EventArgs e)
        {
            if (this.FormPosition != KeyBoardPosition.Bottom)
            {
                this.palTitle_MouseClick(sender, null);
            }
        }

        private void palTitle_MouseClick(object sender, MouseEventArgs e)
        {
        }

        /// <summary>
        /// 键盘界面发生移动时触发事件：主要用于动画效果开发
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FormKeyboard_LocationChanged(object sender, EventArgs e)
        {
            // Setting Location inside AnimalForm raises this event again. The second pass finds
            // the form already clamped, so the position settles after one repeat.
            this.AnimalForm();
            if (this.FormPosition == TouchKeys.KeyBoardPosition.Center)
            {
                // Saves the clamped centred position only, not the docked one.
                this.LastMaxLocation = this.Location;
            }
        }
        #endregion

        #region 消息处理
        /// <summary>
        /// Handles the copy-data message (0x004A) as a text command channel and passes every other
        /// message to the base class. The command text is upper-cased and split on '|'. The first
        /// field picks the action and any following fields are its arguments.
        /// </summary>
        protected override void DefWndProc(ref Message m)
        {
            if (m.Msg == 0x004A)
            {               
                API.COPYDATASTRUCT mystr = new API.COPYDATASTRUCT();
                Type mytype = mystr.GetType();
                // The lParam points at a COPYDATASTRUCT whose lpData holds the command string. A
                // null lpData would throw at ToUpper.
                mystr = (API.COPYDATASTRUCT)m.GetLParam(mytype);

                //不区分大小写的比较
                string strData = mystr.lpData;
                string upperStrData = mystr.lpData.ToUpper();
                string[] strList = null;
                strList = upperStrData.Split('|');
                // Upper-casing makes "wm_show" and "WM_SHOW" equivalent. Unknown commands fall
                // through to default and do nothing.
                switch (strList[0])
                {
                    case "WM_HIDETITLE":
                        this.ShowTitle = false;
                        // uButton1 and uButton2 are shown when the title is hidden and hidden when
                        // it is shown, so they are never visible together with the title bar.
                        this.uButton1.Visible = true;
                        this.uButton2.Visible = true;
                        break;
                    case "WM_SHOWTITLE":
                        this.ShowTitle = true;
                        this.uButton1.Visible = false;
                        this.uButton2.Visible = false;
                        break;
                    case "WM_HIDE":
                        this.Visible = false;
                        break;
                    case "WM_SHOW":
                        this.Visible = true;
                        this.SetCapitalButtonStatus();
                        break;
                    case "WM_CLOSE":
                        // && binds tighter than ||, so the process exits when parentHwnd is null,
                        // or when it holds exactly one handle and that handle is the form's own.
                        // Otherwise the close request is ignored.
                        if (this.parentHwnd == null || this.parentHwnd.Count == 1 && this.parentHwnd[0] == this.Handle)
                        {
                            this.Close();
                            // Application.Exit ends the message loop, so nothing after this runs
                            // for the command.
                            Application.Exit();                            
                        }
                        break;
                    case "WM_BOTTOM":
                        this.FormPosition = KeyBoardPosition.Bottom;
                        break;
                    case "WM_CENTER":
                        this.FormPosition = KeyBoardPosition.Center;
                        break;
                    case "WM_SETLOCATION":
                        // Needs exactly three fields, for example "WM_SETLOCATION|100|200" moves
                        // the form to (100,200). Non-numeric fields make Convert.ToInt32 throw
                        // FormatException.
                        if (strList.Length == 3)
                        {
                            int x = Convert.ToInt32(strList[1]);
                            int y = Convert.ToInt32(strList[2]);
                            this.Location = new Point(x, y);
                        }
                        break;
                    case "WM_SETMINLOCATION":
                        if (strList.Length == 3)
                        {
                            int x = Convert.ToInt32(strList[1]);
                            int y = Convert.ToInt32(strList[2]);
                            // Stores the bottom-docked position only. AnimalForm applies it on the
                            // next move while docked at the bottom.
                            this.LastMinLocation = new Point(x, y);
                        }
                        break;
                    case "WM_CHINESE":
                        this.InputMode = TouchKeys.InputMode.Chinese;
                        break;
                    case "WM_NUMERIC":
                        this.InputMode = TouchKeys.InputMode.Numeric;
                        break;
                    case "WM_ENGLISH":
                        this.InputMode = TouchKeys.InputMode.English;
                        break;
                    case "WM_ADD_HANDLE":
                        // Duplicates are skipped. The polling timer runs only once more than one
                        // handle is registered.
                        if (this.parentHwnd.IndexOf(Convert.ToInt32(strList[1])) == -1)
                        {
                            this.parentHwnd.Add(Convert.ToInt32(strList[1]));
                            ActiveTimer.Enabled = this.parentHwnd.Count > 1;
                        }
                        break;
                    case "WM_REMOVE_HANDLE":
                        // Removing a handle resets the keyboard to English and docked at the
                        // bottom. The form is hidden around these changes and shown again
                        // afterwards. With no handles left, the polling timer stops.
                        this.parentHwnd.Remove(Convert.ToInt32(strList[1]));
                        ActiveTimer.Enabled = this.parentHwnd.Count > 0;
                        this.Visible = false;
                        this.InputMode = TouchKeys.InputMode.English;
                        this.FormPosition = KeyBoardPosition.Bottom;
                        this.Visible = true;
                        break;
                    case "WM_NORMALMINSTYLE":
                        this.LastMinStyle = 0;
                        break;
                    case "WM_SPECIALMINSTYLE":
                        this.LastMinStyle = 1;
                        break;
                    default:
                        break;
                }
                // The prefix is tested on the original-case text, but the culture name comes from
                // the upper-cased first field. For example, "WM_SETCULTUREzh-CN" passes "ZH-CN".
                if (strData.StartsWith("WM_SETCULTURE"))
                {
                    this.SetUICulture(strList[0].Replace("WM_SETCULTURE", ""));
                }


            }
            else
            {
                base.DefWndProc(ref m);
            }
        }
        /// <summary>
        /// 更改语言
        /// </summary>
        /// <param name="cultureName"></param>
        public void SetUICulture(string cultureName)
        {
            try
            {
                // Sets the thread's UI culture and reloads all button texts from resources. Any
                // exception, such as an unknown culture name, is swallowed, and the culture and
                // texts are left as they were when the failure occurs before assignment.
                if (Thread.CurrentThread.CurrentUICulture.Name != cultureName)
                {
                    Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(cultureName);
                    // ApplyUIText must run before the trimming below, or the fresh resource texts
                    // would overwrite the shortened ones.
                    this.ApplyUIText();
                    //由于按钮宽度原因，按钮上的文字会显示不全
                    if (this.btnMode.Text.Length > 3)
                        this.btnMode.Text = this.btnMode.Text.Substring(0, 3);

                    if (this.btnNumMode.Text.Length > 3)
                        this.btnNumMode.Text = this.btnNumMode.Text.Substring(0, 3);

                    if (this.btnCap.Text.Length > 3)
                        this.btnCap.Text = this.btnCap.Text.Substring(0, 3);
                }
            }
            catch
            {
            }

        }

        #endregion

        /// <summary>
        /// Runs only while handles are registered. It acts when the foreground window changes to a
        /// window other than the keyboard itself, so clicking the keyboard never hides it. The form
        /// is then shown if the new window or one of its owners is registered, and hidden
        /// otherwise.
        /// </summary>
        private void ActiveTimer_Tick(object sender, EventArgs e)
        {
            bool visible = false;
            IntPtr activeHwnd = UFIDA.Retail.TouchKeys.API.GetForegroundWindow();
            if (activeHwnd != lastActiveHwnd && activeHwnd != this.Handle)
            {
                // The handle is remembered even when visibility doesn't change, so the owner-chain
                // walk runs once per foreground switch, not on every tick.
                lastActiveHwnd = activeHwnd;
                visible = this.ExistIntPtrList(activeHwnd);
                if (this.Visible != visible)
                {
                    this.Visible = visible;
                    if (this.Visible)
                    {
                        this.BringToFront();
                    }
                }
            }
        }
        /// <summary>
        /// 递归查找窗口句柄及其父窗口句柄是否在已登记的句柄列表中
        /// </summary>
        /// <param name="hwnd"></param>
        /// <returns></returns>
        private bool ExistIntPtrList(nint hwnd)
        {
            bool flag = false;
            flag = this.parentHwnd.IndexOf(hwnd) != -1;
            if (!flag)
            {
                // Reads the window's owner handle. The recursion climbs one owner per call and
                // stops with false when a window has no owner.
                IntPtr prHwnd = UFIDA.Retail.TouchKeys.API.GetWindowLong(hwnd, (int)UFIDA.Retail.TouchKeys.API.eWindowLong.GWL_HWNDPARENT);
                if (prHwnd != IntPtr.Zero)
                    flag = this.ExistIntPtrList(prHwnd);
            }
            return flag;
        }

        /// <summary>
        /// Switches between bottom-docked and centred layouts. The form is hidden while
        /// FormPosition changes and then shown again.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Visible = false;

            if (this.FormPosition == KeyBoardPosition.Bottom)
            {
                this.FormPosition = KeyBoardPosition.Center;
            }
            else
            {
                this.FormPosition = KeyBoardPosition.Bottom;
            }

            this.Visible = true;

        }

        private void FormKeyboard_SizeChanged(object sender, EventArgs e)
        {
        }

        private void UFormKeyboard_Shown(object sender, EventArgs e)
        {
            // Pins the close button one pixel in from the top-right corner and the title button
            // one pixel in from the top-left. These positions depend on the width the form has
            // when first shown.
            this.btnClose.Location = new Point(this.Width - this.btnClose.Width - 1, 1);
            this.btnTitle.Location = new Point(1, 1);
        }

        private void palTitle_Paint(object sender, PaintEventArgs e)
        {
            // When docked at the bottom, draws a one-pixel border on the top, left and right edges
            // of the title panel, leaving the bottom open. The sizes come from the clip rectangle.
            if (this.formPosition == KeyBoardPosition.Bottom)
            {
                using (Pen pen = new Pen(Color.FromArgb(91, 121, 163), 1))
                {
                    e.Graphics.DrawLine(pen, 0, 0, e.ClipRectangle.Width - 1, 0);
                    e.Graphics.DrawLine(pen, 0, 1, 0, e.ClipRectangle.Height - 1);
                    e.Graphics.DrawLine(pen, e.ClipRectangle.Width - 1, 1, e.ClipRectangle.Width - 1, e.ClipRectangle.Height - 1);
                }
            }
        }

        /// <summary>
        /// Loads every button caption and the form title from the resource class for the current UI
        /// culture. Each assignment overwrites any trimming done earlier, so callers that shorten
        /// text must trim afterwards.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnNumEnt.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumEnt_Text;
            this.btnNumBack.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumBack_Text;
            this.btnNumMode.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumMode_Text;
            this.btnNum100.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum100_Text;
            this.btnNum9.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum9_Text;
            this.btnNum8.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum8_Text;
            this.btnNum0.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum0_Text;
            this.btnNum1.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum1_Text;
            this.btnNumDot.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumDot_Text;
            this.btnNum2.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum2_Text;
            this.btnNum10.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum10_Text;
            this.btnNumMinus.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumMinus_Text;
            this.btnNum3.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum3_Text;
            this.btnNum20.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum20_Text;
            this.btnNum50.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum50_Text;
            this.btnNum6.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum6_Text;
            this.btnNum5.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum5_Text;
            this.btnNum4.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum4_Text;
            this.btnNum7.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum7_Text;
            this.btnEnt.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnEnt_Text;
            this.btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnMode_Text;
            this.btn0.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn0_Text;
            this.btn9.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn9_Text;
            this.btn8.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn8_Text;
            this.btn7.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn7_Text;
            this.btn6.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn6_Text;
            this.btn5.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn5_Text;
            this.btn4.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn4_Text;
            this.btn3.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn3_Text;
            this.btn2.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn2_Text;
            this.btnCap.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnCap_Text;
            this.btnP.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnP_Text;
            this.btnO.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnO_Text;
            this.btnI.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnI_Text;
            this.btnU.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnU_Text;
            this.btnY.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnY_Text;
            this.btnT.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnT_Text;
            this.btnR.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnR_Text;
            this.btnE.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnE_Text;
            this.btnW.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnW_Text;
            this.btnK.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnK_Text;
            this.btnL.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnL_Text;
            this.btnJ.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnJ_Text;
            this.btnH.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnH_Text;
            this.btnG.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnG_Text;
            this.btnF.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnF_Text;
            this.btnD.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnD_Text;
            this.btnS.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnS_Text;
            this.btnBack.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnBack_Text;
            this.btnM.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnM_Text;
            this.btnN.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnN_Text;
            this.btnB.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnB_Text;
            this.btnV.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnV_Text;
            this.btnC.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnC_Text;
            this.btnX.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnX_Text;
            this.btnZ.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnZ_Text;
            this.btnDot.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnDot_Text;
            this.btnA.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnA_Text;
            this.btnQ.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnQ_Text;
            this.btn1.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn1_Text;
            this.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_Text;
            this.btnTitle.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0005;
        }

        /// <summary>
        /// Disposes the designer's component container when called from Dispose(), then lets the
        /// base form release its window and controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
