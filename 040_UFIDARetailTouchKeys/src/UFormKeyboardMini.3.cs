/*
 * Drives a floating on-screen keyboard window. Global key and mouse hooks keep its buttons and
 * input mode in step with the physical keyboard and decide when the window may take focus. Other
 * processes steer it by sending WM_COPYDATA text commands, which change title visibility,
 * position, input mode, UI culture and the list of client windows held in parentHwnd. ActiveTimer
 * polls the foreground window and shows the keyboard only while that window, or a window in its
 * owner chain, is registered. Every move goes through AnimalForm, which either clamps the window
 * to rect or snaps it back to LastMinLocation.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using UFIDA.Retail.HookEx;
using UFIDA.Retail.NewComponents;
using System.Collections.Generic;
using System.Globalization;

namespace UFIDA.Retail.TouchKeys
{
    public partial class UFormKeyboardMini : Form
    {
        /// <summary>
        /// AnimalForm uses these widths to keep the keyboard inside rect: 214 in Numeric mode and
        /// 440 in every other mode. The clamp uses these numbers and not the form's current Width.
        /// </summary>
        public static int FORM_WIDTH = 440;
        public static int NUM_FORM_WIDTH = 214;
        public static int FORM_HEIGHT = 144;

        #region "键盘事件"

        /// <summary>
        /// The global hook calls this for each physical key press. The matching key button is
        /// updated first. Num Lock also switches the whole keyboard between English and Numeric
        /// layouts.
        /// </summary>
        private void HookOnGlobalKeyDown(object sender, KeyExEventArgs e)
        {
            SetButtonStatus(e, true);
            if (e.KeyCode == Keys.NumLock)
            {
                // The mode follows the lock state read here: Num Lock on gives English, off gives
                // Numeric. The capital button is then refreshed for the new layout.
                if (Control.IsKeyLocked(Keys.NumLock))
                {
                    this.InputMode = InputMode.English;
                }
                else
                {
                    this.InputMode = InputMode.Numeric;
                }
                this.SetCapitalButtonStatus();

            }
        }

        private void HookOnGlobalKeyUp(object sender, KeyExEventArgs e)
        {
            // Releasing the key clears the pressed state that HookOnGlobalKeyDown set on the
            // matching button.
            SetButtonStatus(e, false);
        }
        private bool IsCommonKeyOn(short key)
        {
            short status = NativeMethods.GetKeyState(key);
            // The mask -128 is 0xFF80 as a short, so the test passes only when bits 7 to 15 are
            // all set. GetKeyState sets the high-order bit while the key is held down.
            return ((status & -128) == -128);
        }
        private bool IsSPactialKeyOn(short key)
        {
            short status = NativeMethods.GetKeyState(key);
            // Bit 0 of GetKeyState is the toggle state, for example Caps Lock or Num Lock being
            // on, not whether the key is held.
            return ((status & 0x0001) == 0x0001);
        }
        #endregion

        #region "鼠标事件"
        /// <summary>
        /// The global mouse hook calls this for mouse activity anywhere on screen, so e.Location is
        /// in screen coordinates. That is why the zone is built from the form's Location.
        /// </summary>
        private void HookOnMouseActivity(Object sener, MouseExEventArgs e)
        {
            Point pt = e.Location;
            if (e.Button == MouseButtons.Left)
            {
                // The drag zone starts 130 px right of the form's left edge and covers the rest of
                // the title height. Example: a form at (100,50), 440 wide, with a 20 px title
                // gives x 230 to 570 and y 50 to 70.
                Rectangle moveZone = new Rectangle(new Point(Location.X + 130, Location.Y), new Size(Width - 130, palTitle.Height));//keyboardtitle
                if (FormPosition == KeyBoardPosition.Center && palTitle.Visible
                    && moveZone.Contains(pt))
                {
                    // A left press in the centred title zone clears the WS_DISABLED bit from the
                    // extended style and sends WM_SETFOCUS, so the form can take the press that
                    // starts a drag.
                    NativeMethods.SetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE, (int)NativeMethods.GetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE) & ~KeyboardConstaint.WS_DISABLED);
                    NativeMethods.SendMessage(this.Handle, KeyboardConstaint.WM_SETFOCUS, IntPtr.Zero, IntPtr.Zero);

                }
                else
                {
                    // Any other left press sets the bit again. The form stays disabled in that
                    // respect until the next press lands inside the title zone.
                    NativeMethods.SetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE, (int)NativeMethods.GetWindowLong(this.Handle, KeyboardConstaint.GWL_EXSTYLE) | KeyboardConstaint.WS_DISABLED);
                }

            }


        }


        #endregion

        #region "窗体位置及大小设定"

        /// <summary>
        /// When centred, this keeps the window on screen horizontally and vertically. In any other
        /// position it forces the window back to LastMinLocation. Setting Left, Top or Location
        /// raises LocationChanged again, which re-enters here. The second pass finds the window
        /// already in range, so the recursion stops.
        /// </summary>
        private void AnimalForm()
        {
            try
            {
                if (this.formPosition == KeyBoardPosition.Center)
                {
                    // Example: rect.Width is 1024, Left is 700 and the mode is English. Then 700 +
                    // 440 = 1140 > 1024, so Left becomes 584. On re-entry 584 + 440 = 1024 is not
                    // greater, so nothing changes.
                    if ((this.Left
                         + (inputMode == InputMode.Numeric ? NUM_FORM_WIDTH : FORM_WIDTH)) > rect.Width)
                    {
                        this.Left = rect.Width - (inputMode == InputMode.Numeric ? NUM_FORM_WIDTH : FORM_WIDTH);
                    }
                    else if (this.Left <= 0)
                        this.Left = 0;

                    // The vertical clamp uses the real Height, unlike the horizontal clamp.
                    if (this.Top <= 0)
                        this.Top = 0;
                    else if ((this.Top + this.Height) > rect.Height)
                        this.Top = rect.Height - this.Height;
                }
                else
                {
                    Location = LastMinLocation;
                }
                this.Refresh();
            }
            catch (Exception ex)
            {
                // Any failure while repositioning shows the message and closes the keyboard.
                MessageBox.Show(ex.Message);
                this.Close();
            }
        }

        private void palTitle_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                // Releasing mouse capture and then posting a non-client left press on the caption
                // hands the drag to Windows, so the borderless form moves as if its title bar were
                // dragged.
                API.ReleaseCapture();
                API.SendMessage((int)this.Handle, API.WM_NCLBUTTONDOWN, API.HTCAPTION, ref lParam);
            }
        }

        private void palTitle_MouseLeave(object sender, EventArgs e)
        {
            if (FormPosition == KeyBoardPosition.Center)
            {
                palTitle_MouseClick(sender, null);
            }
        }

        private void palTitle_MouseHover(object sender, EventArgs e)
        {
            if (FormPosition != KeyBoardPosition.Center)
            {
                palTitle_MouseClick(sender, null);
            }
        }

        private void palTitle_MouseClick(object sender, MouseEventArgs e)
        {
        }

        private void FormKeyboard_LocationChanged(object sender, EventArgs e)
        {
            // The clamp runs first, so LastMaxLocation stores the corrected centred position.
            // Locations taken in Bottom mode are never recorded here.
            AnimalForm();
            if (FormPosition == KeyBoardPosition.Center)
                LastMaxLocation = Location;
        }
        #endregion

        #region "标准消息处理"

        protected override void DefWndProc(ref Message m)
        {
            try
            {
                switch (m.Msg)
                {
                    // The command is the lpData text in upper case, split on '|'. The first field
                    // is the command name and any later fields are its arguments. Example:
                    // "WM_SETLOCATION|100|200" moves the form to (100,200). WM_COPYDATA is handled
                    // entirely here and never reaches base.DefWndProc.
                    case API.WM_COPYDATA:
                        API.COPYDATASTRUCT cd = new API.COPYDATASTRUCT();
                        Type hType = cd.GetType();
                        cd = (API.COPYDATASTRUCT)m.GetLParam(hType);
                        string getMessage = cd.lpData;
                        string msg = cd.lpData.ToUpper();
                        string[] strArr = null;
                        strArr = msg.Split('|');
                        switch (strArr[0])
                        {
                            case "WM_HIDETITLE":
                                this.ShowTitle = false;
                                break;

                            case "WM_SHOWTITLE":
                                this.ShowTitle = true;
                                break;
                            case "WM_HIDE":
                                this.Visible = false;
                                break;
                            case "WM_SHOW":
                                this.Visible = true;
                                SetCapitalButtonStatus();
                                break;
                            case "WM_CLOSE":
                                // The window closes and the application exits only when no clients
                                // are tracked, or the only tracked handle is the keyboard itself.
                                // Otherwise WM_CLOSE is ignored.
                                if (this.parentHwnd == null || (this.parentHwnd.Count == 1 && this.parentHwnd[0] == this.Handle))
                                {
                                    Close();
                                    Application.Exit();
                                }
                                break;
                            case "WM_BOTTOM":
                                FormPosition = KeyBoardPosition.Bottom;
                                break;
                            case "WM_CENTER":
                                FormPosition = KeyBoardPosition.Center;
                                break;
                            case "WM_SETLOCATION":
                                // Location commands need exactly two numbers and are silently
                                // ignored otherwise. Non-numeric text makes Convert.ToInt32 throw,
                                // which the outer catch turns into a message box and Close.
                                if (strArr.Length != 3)
                                    break;
                                int x = Convert.ToInt32(strArr[1]);
                                int y = Convert.ToInt32(strArr[2]);
                                Location = new Point(x, y);
                                break;
                            case "WM_SETMINLOCATION":
                                if (strArr.Length != 3)
                                    break;
                                int minx = Convert.ToInt32(strArr[1]);
                                int miny = Convert.ToInt32(strArr[2]);
                                LastMinLocation = new Point(minx, miny);
                                break;
                            case "WM_CHINESE":
                                this.InputMode = InputMode.Chinese;
                                break;
                            case "WM_NUMERIC":
                                this.InputMode = InputMode.Numeric;
                                break;
                            case "WM_ENGLISH":
                                this.InputMode = InputMode.English;
                                break;

                            case "WM_ADD_HANDLE":
                                // The handle comes from the decimal text in the second field. A
                                // handle already in the list is ignored. Polling starts only when
                                // more than one handle is present.
                                if ((parentHwnd.IndexOf(new IntPtr(Convert.ToInt32(strArr[1])))) == -1)
                                {
                                    parentHwnd.Add(new IntPtr(Convert.ToInt32(strArr[1])));

                                    ActiveTimer.Enabled = parentHwnd.Count > 1;
                                }
                                break;
                            case "WM_REMOVE_HANDLE":

                                // Removing a handle that is not listed changes nothing in the
                                // list. The form is still hidden, reset to English at the bottom,
                                // and shown again. A missing second field throws
                                // IndexOutOfRangeException, which ends in the outer catch.
                                parentHwnd.Remove(new IntPtr(Convert.ToInt32(strArr[1])));
                                ActiveTimer.Enabled = parentHwnd.Count > 0;
                                this.Visible = false;
                                this.InputMode = InputMode.English;
                                this.FormPosition = KeyBoardPosition.Bottom;
                                this.Visible = true;
                                break;
                            case "WM_NORMALMINSTYLE":
                                LastMinStyle = 0;
                                break;
                            case "WM_SPECIALMINSTYLE":
                                LastMinStyle = 1;
                                break;

                        }
                        //设置语言
                        if (getMessage.StartsWith("WM_SETCULTURE"))
                        {
                            // Runs after the switch for every WM_COPYDATA message. StartsWith
                            // tests the original-case text, so the prefix must arrive in upper
                            // case. The culture name is taken from the upper-cased first field.
                            // Example: "WM_SETCULTUREen-US" yields "EN-US".
                            this.SetUICulture(strArr[0].Replace("WM_SETCULTURE", ""));
                        }
                        break;
                    default:
                        // Every message other than WM_COPYDATA gets the default handling.
                        base.DefWndProc(ref m);
                        break;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                this.Close();
            }
        }
        /// <summary>
        /// Switches the UI culture of the calling thread and rewrites all button and caption texts.
        /// An unknown culture name or any other exception is swallowed and the method just returns.
        /// If the culture is already current, nothing is reapplied.
        /// </summary>
        public void SetUICulture(string cultureName)
        {
            try
            {
                if (System.Threading.Thread.CurrentThread.CurrentUICulture.Name == cultureName)
                    return;
                System.Threading.Thread.CurrentThread.CurrentUICulture = new CultureInfo(cultureName);
                ApplyUIText();

                //在英文环境显示会超出边框所以只截取表示大小写三个字符
                if (btnMode.Text.Length > 3)
                {
                    // Only the first three characters are kept. Example: a five-character label
                    // "ABCDE" becomes "ABC".
                    btnMode.Text = btnMode.Text.Substring(0, 3);
                }
                if (btnNumMode.Text.Length > 3)
                {
                    btnNumMode.Text = btnNumMode.Text.Substring(0, 3);
                }
                //显示大小写切换
                if (btnCap.Text.Length > 3)
                {
                    btnCap.Text = btnCap.Text.Substring(0, 3);
                }
            }
            catch
            {
            }
        }
        #endregion

        #region "遮挡窗口消失判定处理"

        /// <summary>
        /// Acts only when the foreground window has changed and is not the keyboard itself.
        /// Clicking the keyboard therefore never hides it. The keyboard is shown exactly when the
        /// new foreground window, or any window in its owner chain, is registered in parentHwnd.
        /// </summary>
        private void ActiveTimer_Tick(object sender, EventArgs e)
        {
            bool bRet = false;
            IntPtr receiverActiveHwnd = API.GetForegroundWindow();
            if ((receiverActiveHwnd != lastActiveHwnd) && receiverActiveHwnd != Handle)
            {
                // This is recorded before the lookup, so the same foreground window is evaluated
                // only once until another one comes forward.
                lastActiveHwnd = receiverActiveHwnd;
                //显示标记
                bRet = ExistIntPtrList(receiverActiveHwnd);
                if (this.Visible != bRet)
                {
                    this.Visible = bRet;
                    if (Visible)
                        BringToFront();
                }
            }

        }
        /// <summary>
        /// Walks the owner chain through GWL_HWNDPARENT, recursing once per level until a
        /// registered handle is found or the owner is zero. Example: a dialog owned by a registered
        /// main window returns true on the second level.
        /// </summary>
        private bool ExistIntPtrList(IntPtr hwnd)
        {
            bool bValue = false;
            bValue = ((parentHwnd.IndexOf(hwnd)) == -1) ? false : true;
            if (!bValue)
            {
                IntPtr ptrNode = API.GetWindowLong(hwnd, API.GWL_HWNDPARENT);
                if (ptrNode != IntPtr.Zero)
                {
                    bValue = ExistIntPtrList(ptrNode);
                }
            }
            return bValue;
        }
        #endregion

        #region "关闭键盘窗体"

        /// <summary>
        /// Toggles between Bottom and Centered placement. The form is hidden while FormPosition
        /// changes and shown again afterwards.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            //保存当前位置
            Point curPoint = Location;
            this.Visible = false;
            if (FormPosition == KeyBoardPosition.Bottom)
                FormPosition = KeyBoardPosition.Center;
            else
                FormPosition = KeyBoardPosition.Bottom;
            this.Visible = true;
        }
        #endregion

        #region "标题设定"

        private void FormKeyboard_SizeChanged(object sender, EventArgs e)
        {

        }

        #endregion

        private void UFormKeyboard_Shown(object sender, EventArgs e)
        {
            // Pins the close button to the top right with a 1 px inset. Example: a width of 440
            // and a button 20 wide gives x = 419. The title button sits at (1,1).
            btnClose.Location = new System.Drawing.Point(this.Width - btnClose.Width - 1, 1);
            btnTitle.Location = new System.Drawing.Point(1, 1);
        }

        private void palTitle_Paint(object sender, PaintEventArgs e)
        {
            //标题填充线
            if (formPosition == KeyBoardPosition.Center)
                using (Pen pen = new Pen(Color.FromArgb(0x5B, 0x79, 0xA3), 1))
                {
                    // Only the top, left and right edges are drawn, and only in Center position.
                    // The bottom edge is left open.
                    e.Graphics.DrawLine(pen, 0, 0, e.ClipRectangle.Width - 1, 0);//上边
                    e.Graphics.DrawLine(pen, 0, 1, 0, e.ClipRectangle.Height - 1);//左边
                    e.Graphics.DrawLine(pen, e.ClipRectangle.Width - 1, 1, e.ClipRectangle.Width - 1, e.ClipRectangle.Height - 1);//右边
                }
        }
        #region 资源处理

        /// <summary>
        /// Reloads every key label and the form caption from the resource properties. SetUICulture
        /// calls this right after changing CurrentUICulture. The three-character truncation happens
        /// afterwards, in SetUICulture.
        /// </summary>
        private void ApplyUIText()
        {
            btnNumEnt.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumEnt_Text;
            btnNumBack.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumBack_Text;
            btnNumMode.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumMode_Text;
            btnNum100.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum100_Text;
            btnNum9.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum9_Text;
            btnNum8.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum8_Text;
            btnNum0.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum0_Text;
            btnNum1.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum1_Text;

            btnNumDot.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumDot_Text;
            btnNum2.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum2_Text;
            btnNum10.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum10_Text;
            btnNumMinus.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNumMinus_Text;
            btnNum3.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum3_Text;
            btnNum20.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum20_Text;
            btnNum50.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum50_Text;
            btnNum6.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum6_Text;
            btnNum5.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum5_Text;
            btnNum4.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum4_Text;
            btnNum7.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnNum7_Text;
            btnEnt.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnEnt_Text;
            btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnMode_Text;
            btn0.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn0_Text;
            btn9.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn9_Text;
            btn8.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn8_Text;
            btn7.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn7_Text;
            btn6.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn6_Text;
            btn5.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn5_Text;
            btn4.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn4_Text;
            btn3.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn3_Text;
            btn2.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn2_Text;
            btnCap.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnCap_Text;
            btnP.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnP_Text;
            btnO.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnO_Text;
            btnI.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnI_Text;
            btnU.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnU_Text;
            btnY.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnY_Text;
            btnT.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnT_Text;
            btnR.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnR_Text;
            btnE.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnE_Text;
            btnW.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnW_Text;
            btnK.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnK_Text;
            btnL.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnL_Text;
            btnJ.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnJ_Text;
            btnH.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnH_Text;
            btnG.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnG_Text;
            btnF.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnF_Text;
            btnD.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnD_Text;
            btnS.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnS_Text;
            btnBack.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnBack_Text;
            btnM.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnM_Text;
            btnN.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnN_Text;
            btnB.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnB_Text;
            btnV.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnV_Text;
            btnC.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnC_Text;
            btnX.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnX_Text;
            btnZ.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnZ_Text;
            btnDot.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnDot_Text;
            btnA.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnA_Text;
            btnQ.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btnQ_Text;
            btn1.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_btn1_Text;
            this.Text = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_UFormKeyboard_Text;
            btnTitle.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0005;
        }
        #endregion
    }
}
