/*
 * Implements a small on-screen touch keyboard form that turns button clicks into synthetic Windows
 * key presses and shows physical key state on its buttons. The constructor gives each button in
 * the main and numeric panels a virtual-key code derived from its control name, wires every one to
 * a shared click handler, registers the Caps Lock button as a two-state key and starts a global
 * keyboard and mouse hook. Clicks flow from ButtonOnClick through SendKeyCommand to SendInput,
 * while the mode buttons instead switch InputMode, which shows or hides the numeric pad and
 * resizes the form. FormPosition switches between a full keyboard centred on screen and a
 * collapsed title button at the bottom of the screen, whose look LastMinStyle selects. The static
 * button maps are shared by all instances and rebuilt by each constructor.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

#region using UFIDA
using UFIDA.Retail.HookEx;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.NewComponents;
#endregion

namespace UFIDA.Retail.TouchKeys
{
    public partial class UFormKeyboardMini : System.Windows.Forms.Form
    {
        /// <summary>
        /// Height given back to the title panel when the keyboard returns to the centred layout.
        /// </summary>
        int TITLE_HEIGHT = 22;

        #region Fields

        /// <summary>
        /// Backing value for ShowTitle; it starts true, so a first assignment of true leaves the
        /// form height untouched.
        /// </summary>
        bool showTitle = true;
        IntPtr lastActiveHwnd = IntPtr.Zero;

        /// <summary>
        /// Location restored when FormPosition switches to Center; the constructor sets it to the
        /// middle of the primary screen.
        /// </summary>
        Point LastMaxLocation = new Point(0, 0);
        /// <summary>
        /// Location for the collapsed bottom layout; the Bottom branch of FormPosition recomputes
        /// it from the working area before moving the form there.
        /// </summary>
        Point LastMinLocation = new Point(0, 0);

        /// <summary>
        /// Chooses the look of the collapsed title button: 0 gives a wide bar, and any other value
        /// gives a small icon button.
        /// </summary>
        public int LastMinStyle
        {
            get { return _LastMinStyle; }
            set
            {
                // The button is restyled only on a real change, so assigning the same style again
                // neither resets the button nor moves the form.
                if (value != _LastMinStyle)
                {
                    _LastMinStyle = value;
                    // Style 0 is a 129 by 27 bar at the form's top-left corner with the icon
                    // before the text; the Bottom layout uses the same 129 as its minimum width
                    // and 27 as its height.
                    if (_LastMinStyle == 0)
                    {
                        this.btnTitle.AutoSizeWithBackgroudImage = false;
                        this.btnTitle.Font = new System.Drawing.Font("宋体", 9.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.Size = new System.Drawing.Size(129, 27);
                        this.btnTitle.BackgroundImage = global::UFIDA.Retail.TouchKeys.Properties.Resources.keyBar;
                        this.btnTitle.BorderColor = System.Drawing.SystemColors.ControlText;
                        this.btnTitle.BorderSize = 0F;
                        this.btnTitle.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
                        this.btnTitle.GroupName = "";
                        this.btnTitle.HightLightBackColor = System.Drawing.SystemColors.Control;
                        this.btnTitle.HightLightBackgroundImage = null;
                        this.btnTitle.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
                        this.btnTitle.Font = new System.Drawing.Font("宋体", 9.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.HightLightForeColor = System.Drawing.SystemColors.ActiveCaptionText;
                        this.btnTitle.Image = global::UFIDA.Retail.TouchKeys.Properties.Resources.btnTitle;
                        this.btnTitle.IsHightLight = false;
                        this.btnTitle.IsLinearGradientBack = false;
                        this.btnTitle.IsRoundCorner = false;
                        this.btnTitle.LinearGradientFrontColor = System.Drawing.Color.White;
                        this.btnTitle.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                        this.btnTitle.LinearGradientScale = 1F;
                        this.btnTitle.Location = new System.Drawing.Point(0, 0);
                        this.btnTitle.MouseDownBackColor = System.Drawing.SystemColors.Control;
                        this.btnTitle.MouseDownBackgroundImage = null;
                        this.btnTitle.Font = new System.Drawing.Font("宋体", 9.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.MouseDownForeColor = System.Drawing.SystemColors.ActiveCaptionText;
                        this.btnTitle.MouseEnterBackgroundImage = null;
                        this.btnTitle.TabIndex = 1;
                        this.btnTitle.TextImagePadding = 5;
                        this.btnTitle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
                        this.btnTitle.Title = "";
                        this.btnTitle.ToolTips = "";
                        this.btnTitle.UseVisualStyleBackColor = false;
                        this.btnTitle.Visible = false;
                        this.btnTitle.VKCode = 0;
                    }
                    else
                    {
                        // Any other style is a 52 by 39 button with the icon above the text and
                        // its own pressed-state image and colours; the Bottom layout sizes the
                        // form to the same 52 by 39.
                        this.btnTitle.AutoSizeWithBackgroudImage = false;
                        this.btnTitle.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.ForeColor = System.Drawing.Color.White;
                        this.btnTitle.Size = new System.Drawing.Size(52, 39);
                        this.btnTitle.BackgroundImage = global::UFIDA.Retail.TouchKeys.Properties.Resources.btnTitle2_min;
                        this.btnTitle.BorderColor = System.Drawing.SystemColors.ControlText;
                        this.btnTitle.BorderSize = 0F;
                        this.btnTitle.GroupName = "";
                        this.btnTitle.HightLightBackColor = System.Drawing.SystemColors.Control;
                        this.btnTitle.HightLightBackgroundImage = null;
                        this.btnTitle.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
                        this.btnTitle.HightLightFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.HightLightForeColor = System.Drawing.Color.White;
                        this.btnTitle.Image = global::UFIDA.Retail.TouchKeys.Properties.Resources.lbIconKeyboard_min;
                        this.btnTitle.IsHightLight = false;
                        this.btnTitle.IsLinearGradientBack = false;
                        this.btnTitle.IsRoundCorner = false;
                        this.btnTitle.LinearGradientFrontColor = System.Drawing.Color.White;
                        this.btnTitle.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                        this.btnTitle.LinearGradientScale = 1F;
                        this.btnTitle.Location = new System.Drawing.Point(133, 3);
                        this.btnTitle.MouseDownBackColor = System.Drawing.SystemColors.Control;
                        this.btnTitle.MouseDownBackgroundImage = global::UFIDA.Retail.TouchKeys.Properties.Resources.btnTitle2_a_min;
                        this.btnTitle.MouseDownFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.MouseDownForeColor = System.Drawing.Color.Black;
                        this.btnTitle.MouseEnterBackgroundImage = null;
                        this.btnTitle.TabIndex = 2;
                        this.btnTitle.TextImagePadding = 0;
                        this.btnTitle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
                        this.btnTitle.Title = "";
                        this.btnTitle.ToolTips = "";
                        this.btnTitle.UseVisualStyleBackColor = false;
                        // Both styles leave btnTitle hidden; the Bottom branch of FormPosition is
                        // what shows it again.
                        this.btnTitle.Visible = false;
                        this.btnTitle.VKCode = 0;
                    }

                    // Re-applies the current position so the form's size, region and location are
                    // rebuilt for the new style; in the Bottom layout the new look therefore takes
                    // effect at once.
                    this.FormPosition = formPosition;
                }
            }
        }

        public Point MinLocation
        {
            set { LastMinLocation = value; }
        }

        /// <summary>
        /// Shows or hides the title panel and grows or shrinks the form by that panel's height,
        /// changing the height only when visibility actually flips. Example: with FORM_HEIGHT 300
        /// and a 22-pixel title panel, hiding gives a height of 278.
        /// </summary>
        public bool ShowTitle
        {
            set
            {
                if (showTitle != value)
                {
                    this.palTitle.Visible = value;
                    if (value) this.Height = FORM_HEIGHT;
                    else this.Height = FORM_HEIGHT - this.palTitle.Height;
                }
                this.showTitle = value;
            }
            get { return showTitle; }
        }

        /// <summary>
        /// A mode switch updates the mode button's label, the language setting through Language,
        /// and the numeric pad's visibility and docking together with the form width.
        /// </summary>
        public InputMode InputMode
        {
            set
            {
                inputMode = value;
                switch (inputMode)
                {
                    case InputMode.Chinese:
                        btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0001;
                        Language.SetCNLanguage();
                        // The resize happens only when the numeric pad was visible, so choosing
                        // Chinese while already in the plain layout leaves width and close button
                        // as they are.
                        if (palNum.Visible == true)
                        {
                            palNum.Visible = false;
                            this.palNum.Dock = System.Windows.Forms.DockStyle.Right;
                            this.Width = FORM_WIDTH;
                            // The close button is pinned to the top-right corner with a 1-pixel
                            // gap: for a 600-pixel form and a 20-pixel button, x is 600 - 20 - 1 =
                            // 579.
                            btnClose.Location = new System.Drawing.Point(FORM_WIDTH - btnClose.Width - 1, 1);
                        }
                        break;

                    case InputMode.Numeric:
                        btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0002;
                        Language.SetEngLanguage();
                        // Numeric mode docks the pad on the left and widens the form to
                        // NUM_FORM_WIDTH, but only on the change from hidden to visible.
                        if (palNum.Visible == false)
                        {
                            palNum.Visible = true;
                            this.palNum.Dock = System.Windows.Forms.DockStyle.Left;
                            this.Width = NUM_FORM_WIDTH;
                            btnClose.Location = new System.Drawing.Point(NUM_FORM_WIDTH - btnClose.Width - 1, 1);
                        }
                        break;

                    // Any other mode, English included, hides the pad and resets the width
                    // unconditionally, whatever the previous state.
                    default:
                        btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0003;
                        Language.SetEngLanguage();
                        this.palNum.Visible = false;
                        this.palNum.Dock = System.Windows.Forms.DockStyle.Right;
                        this.Width = FORM_WIDTH;
                        btnClose.Location = new System.Drawing.Point(FORM_WIDTH - btnClose.Width - 1, 1);
                        break;
                }

                // Mode labels are cut to their first three characters so they fit on the key, the
                // same rule the constructor applies to its labels.
                if (btnMode.Text.Length > 3)
                    btnMode.Text = btnMode.Text.Substring(0, 3);
                // The region is reset to the full rectangle of the new size; the collapsed Bottom
                // layout may have left a smaller rounded region that would otherwise clip the
                // widened form.
                this.Region = new Region(new Rectangle(new Point(0, 0), new Size(this.Width, this.Height)));
            }

            get { return inputMode; }
        }

        /// <summary>
        /// Switches between the full centred keyboard and the collapsed title button at the bottom
        /// of the screen; the value is stored first so LastMinStyle can re-apply it later.
        /// </summary>
        public KeyBoardPosition FormPosition
        {
            set
            {
                this.formPosition = value;
                switch (value)
                {
                    case KeyBoardPosition.Center://键盘显示在中间

                        // In the Center layout the title button is undocked and hidden and the
                        // title panel returns to TITLE_HEIGHT, so the keys show again below it.
                        this.btnTitle.Dock = DockStyle.None;
                        this.palTitle.Height = TITLE_HEIGHT;
                        this.btnTitle.Visible = false;
                        // In numeric mode the form takes the numeric pad's own width, otherwise
                        // the standard keyboard width.
                        if (inputMode == Retail.TouchKeys.InputMode.Numeric)
                        {
                            this.Width = palNum.Width;
                        }
                        else
                        {
                            this.Width = FORM_WIDTH;
                        }
                        // ShowTitle only changes the height when its value flips, so the full
                        // height is set explicitly afterwards.
                        this.ShowTitle = true;
                        this.Height = FORM_HEIGHT;
                        // The region is rebuilt once width and height are final, replacing any
                        // rounded region from the collapsed layout.
                        this.Region = new Region(new Rectangle(new Point(0, 0), new Size(this.Width, this.Height)));
                        // Returns the form to its remembered centred location, then re-pins the
                        // close button to the new width.
                        this.Location = LastMaxLocation;
                        this.btnClose.Location = new System.Drawing.Point(this.Width - btnClose.Width - 1, 1);
                        break;

                    case KeyBoardPosition.Bottom://键盘停靠在下方
                        // The Bottom layout shrinks the whole form to the title button; its size
                        // and shape depend on LastMinStyle.
                        if (this.LastMinStyle == 0)
                        {
                            #region Max Button
                            this.btnTitle.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0005;

                            // The caption is measured in the button's font; the form keeps a
                            // 129-pixel minimum and grows to the text width when the caption is
                            // longer, dropping the icon in that case. Example: a measured width of
                            // 150.4 removes the icon and sets the width to 150, as the cast
                            // truncates.
                            SizeF s = this.CreateGraphics().MeasureString(this.btnTitle.Text, this.btnTitle.Font);
                            if (s.Width > 129)
                            {
                                this.btnTitle.Image = null;
                                this.Width = (int)s.Width;
                            }
                            else this.Width = 129;
                            this.Height = 27;
                            this.Region = new Region(new Rectangle(new Point(0, 0), new Size(this.Width, this.Height)));
                            // The bar sits at the left edge with its bottom on the bottom of the
                            // primary screen's working area: for a working-area height of 1040, y
                            // is 1040 - 27 = 1013.
                            this.LastMinLocation = new Point(0,
                            System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - this.Height);
                            #endregion
                        }
                        else
                        {
                            #region Min Button
                            // The icon style has a fixed 52 by 39 size, placed 4 pixels from the
                            // left and 2 pixels above the working-area bottom: for a height of
                            // 1040 that is (4, 999).
                            this.Width = 52;
                            this.Height = 39;
                            this.btnTitle.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0006;
                            this.LastMinLocation = new Point(4, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - this.Height - 2);

                            // The form outline becomes a path of four 2 by 2 corner arcs, each
                            // inset 1 pixel from the client edges; CloseFigure joins them with
                            // straight edges into a rounded rectangle that becomes the window
                            // region.
                            int RADIUS = 2;
                            GraphicsPath buttonPath = new GraphicsPath();

                            //左上角
                            Rectangle area = this.ClientRectangle;
                            Rectangle r = new Rectangle(area.Location, new System.Drawing.Size(RADIUS, RADIUS));
                            r.X = 1;
                            r.Y = 1;
                            // The rectangle r keeps its 2 by 2 size while it is moved to each
                            // corner in turn; the arcs go clockwise from the top-left, each
                            // sweeping 90 degrees from the start angle that matches its corner.
                            buttonPath.AddArc(r, 180, 90);

                            //右上角
                            r.X = this.ClientRectangle.Right - (RADIUS + 1);
                            buttonPath.AddArc(r, 270, 90);

                            //右下角
                            r.X = this.ClientRectangle.Right - (RADIUS + 1);
                            r.Y = this.ClientRectangle.Bottom - (RADIUS + 1);
                            buttonPath.AddArc(r, 0, 90);

                            //左下角
                            r.X = this.ClientRectangle.Left + 1;
                            r.Y = this.ClientRectangle.Bottom - (RADIUS + 1);
                            buttonPath.AddArc(r, 90, 90);

                            // Close the path
                            buttonPath.CloseFigure();

                            // Set the forms region to the path
                            this.Region = new Region(buttonPath);
                            #endregion
                        }
                        // The title panel grows to the full form height and the fill-docked title
                        // button covers it, so the form shows nothing but that button.
                        this.palTitle.Height = this.Height;
                        this.btnTitle.Visible = true;
                        this.ShowTitle = true;
                        this.btnTitle.Dock = DockStyle.Fill;
                        // Moves the form to the location computed above for the chosen style.
                        this.Location = LastMinLocation;
                        break;
                }
            }

            get
            {
                return this.formPosition;
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Double-buffered user painting is switched on before the controls are created to reduce
        /// flicker. The steps then have to run in order: controls and texts, layout, button
        /// registration, Caps Lock state, and last the global hook.
        /// </summary>
        public UFormKeyboardMini()
        {
            //增加双缓冲，减少窗体画图闪烁的情况
            this.SetStyle(ControlStyles.UserPaint, true);
            this.SetStyle(ControlStyles.DoubleBuffer, true);
            this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            InitializeComponent();
            ApplyUIText();

            // Labels are trimmed after ApplyUIText, so whatever text it assigns is limited to
            // three characters.
            if (btnMode.Text.Length > 3)
                btnMode.Text = btnMode.Text.Substring(0, 3);
            if (btnNumMode.Text.Length > 3)
                btnNumMode.Text = btnNumMode.Text.Substring(0, 3);
            if (btnCap.Text.Length > 3)
                btnCap.Text = btnCap.Text.Substring(0, 3);

            this.Width = FORM_WIDTH;
            // Centres the form on the primary screen's bounds; rect is a field initializer, so it
            // is already set when the constructor body runs. Example: an 800 by 300 form on a 1920
            // by 1080 screen starts at (560, 390).
            LastMaxLocation = new Point((rect.Width - this.Width) / 2, (rect.Height - this.Height) / 2);

            // 初始化
            UFormKeyboardMini.specialVKButtonsMap = new Dictionary<short, IList<UButton>>();
            UFormKeyboardMini.combinationVKButtonsMap = new Dictionary<short, IList<UButton>>();
            IList<UButton> dualStateButtonList = new List<UButton>();

            // capslock按钮因为需要双态处理，特殊处理
            dualStateButtonList.Add(this.btnCap);
            UFormKeyboardMini.specialVKButtonsMap.Add(KeyboardConstaint.VK_CAPITAL, dualStateButtonList);


            // Each UButton in the main key panel gets its virtual-key code from its name and the
            // shared click handler; children that are not UButton are skipped.
            foreach (Control c in this.palKey.Controls)
            {
                UButton button = c as UButton;
                if (button != null)
                {
                    this.SetButtonCtrl(button);
                    button.Click += new EventHandler(ButtonOnClick);
                }
            }

            // The numeric panel is handled the same way; buttons in both panels can share a code,
            // as backspace and enter do.
            foreach (Control c in this.palNum.Controls)
            {
                UButton button = c as UButton;
                if (button != null)
                {
                    this.SetButtonCtrl(button);
                    button.Click += new EventHandler(ButtonOnClick);
                }
            }

            // 设置capslock按钮
            SetCapitalButtonStatus();

            //键盘监听事件初始化
            this.hook = new UserActivityHook(true, true);
            // Attaches the keyboard and mouse handlers to the hook, after every button already has
            // its code.
            HookEvents(true);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Adds this form's own window handle to parentHwnd; the handle exists by the time Load
        /// fires.
        /// </summary>
        private void FormKeyboard_Load(object sender, EventArgs e)
        {
            this.parentHwnd.Add(this.Handle);
        }

        private List<IntPtr> parentHwnd = new List<IntPtr>();

        /// <summary>
        /// Bounds of the whole primary screen, taskbar included, read when the instance is created;
        /// the constructor uses them to centre the form.
        /// </summary>
        Rectangle rect = Screen.PrimaryScreen.Bounds;
        /// <summary>
        /// Syncs the Caps Lock button with the lock state Windows reports, not with the button's
        /// previous highlight.
        /// </summary>
        private void SetCapitalButtonStatus()
        {
            if (Control.IsKeyLocked(Keys.CapsLock))
            {
                btnCap.IsHightLight = true;
            }
            else
            {
                btnCap.IsHightLight = false;
            }
        }

        /// <summary>
        /// Attaches or detaches the three hook handlers; detaching with newly created delegates
        /// works because delegates compare equal by target and method.
        /// </summary>
        private void HookEvents(bool hook)
        {
            if (hook)
            {
                this.hook.KeyDown += new EventHandler<KeyExEventArgs>(HookOnGlobalKeyDown);
                this.hook.KeyUp += new EventHandler<KeyExEventArgs>(HookOnGlobalKeyUp);
                this.hook.MouseActivity += new EventHandler<MouseExEventArgs>(HookOnMouseActivity);
            }
            else
            {
                this.hook.KeyDown -= new EventHandler<KeyExEventArgs>(HookOnGlobalKeyDown);
                this.hook.KeyUp -= new EventHandler<KeyExEventArgs>(HookOnGlobalKeyUp);
                this.hook.MouseActivity -= new EventHandler<MouseExEventArgs>(HookOnMouseActivity);
            }
        }

        /// <summary>
        /// 键盘按钮按下的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ButtonOnClick(object sender, EventArgs e)
        {
            // Clicks from anything other than a UButton are ignored.
            UButton button = sender as UButton;
            if (button == null)
            {
                return;
            }

            // VK_NUMLOCK is the code SetButtonCtrl gives btnNLK, btnMode and btnNumMode; here it
            // cycles the input mode instead of sending a key. English or Chinese go to Numeric,
            // and any other mode goes back to English.
            if (button.VKCode == KeyboardConstaint.VK_NUMLOCK)
            {
                switch (this.InputMode)
                {
                    case InputMode.English:
                        this.InputMode = InputMode.Numeric;
                        break;

                    case InputMode.Chinese:
                        this.InputMode = InputMode.Numeric;
                        break;

                    default:
                        this.InputMode = InputMode.English;
                        break;
                }

                // 数字锁定时，在中英文锁定时对应的CapsLock button状态也要修改
                SetCapitalButtonStatus();
                // Returns before SendKeyCommand, so no key press is sent for a mode switch.
                return;
            }

            // F10,F50,F100,F20
            if (button.VKCode == 126)
            {
                this.SendKeyCommand(this.btnNum1);
                this.SendKeyCommand(this.btnNum0);
            }
            else if (button.VKCode == 127)
            {
                this.SendKeyCommand(this.btnNum5);
                this.SendKeyCommand(this.btnNum0);
            }
            else if (button.VKCode == 128)
            {
                this.SendKeyCommand(this.btnNum1);
                this.SendKeyCommand(this.btnNum0);
                this.SendKeyCommand(this.btnNum0);
            }
            else if (button.VKCode == 129)
            {
                this.SendKeyCommand(this.btnNum2);
                this.SendKeyCommand(this.btnNum0);
            }
            else
            {
                // Every other button is sent as its own code through SendKeyCommand.
                this.SendKeyCommand(button);
            }
        }

        /// <summary>
        /// 在ShiftKeys和CommonKeys容器内查找virtualKeyCode对应的Button
        /// </summary>
        /// <param name="control"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private IList<UButton> FindButtonList(Control control, KeyExEventArgs args)
        {
            // Finds on-screen buttons that match a physical key event, searching only the direct
            // children of the given panel.
            short virtualKeyCode = (short)args.KeyValue;
            // Left and right modifier codes are folded into the generic codes that SetButtonCtrl
            // gives both buttons of a pair; without this a physical right Shift would match no
            // button.
            if (virtualKeyCode == KeyboardConstaint.VK_LCONTROL || virtualKeyCode == KeyboardConstaint.VK_RCONTROL)
            {
                virtualKeyCode = KeyboardConstaint.VK_CONTROL;
            }
            else if (virtualKeyCode == KeyboardConstaint.VK_LSHIFT || virtualKeyCode == KeyboardConstaint.VK_RSHIFT)
            {
                virtualKeyCode = KeyboardConstaint.VK_SHIFT;
            }
            else if (virtualKeyCode == KeyboardConstaint.VK_LMENU || virtualKeyCode == KeyboardConstaint.VK_RMENU)
            {
                virtualKeyCode = KeyboardConstaint.VK_MENU;
            }
            else if (virtualKeyCode == KeyboardConstaint.VK_RWIN)
            {
                virtualKeyCode = KeyboardConstaint.VK_LWIN;
            }

            // 如果是Ctrl，Shift, Windows，Alt组合键
            if (combinationVKButtonsMap.ContainsKey(virtualKeyCode))
            {
                return combinationVKButtonsMap[virtualKeyCode];
            }

            // Otherwise a new list is built from the UButtons whose VKCode equals the folded code;
            // it stays empty when nothing matches.
            IList<UButton> retValList = new List<UButton>();
            foreach (Control c in control.Controls)
            {
                UButton button = c as UButton;
                if (button == null)
                {
                    continue;
                }

                short vc = button.VKCode;
                if (vc == virtualKeyCode)
                {
                    Dictionary<UButton, UButton> mapBetweenLeftRightButton = new Dictionary<UButton, UButton>();
                    if (mapBetweenLeftRightButton.ContainsKey(button))
                    {
                        if ((args.Flags & 1) == 0)
                        {
                            retValList.Add(button);
                        }
                        else
                        {
                            retValList.Add(mapBetweenLeftRightButton[button]);
                        }
                    }
                    else if (mapBetweenLeftRightButton.Values.Contains(button))
                    {
                        if ((args.Flags & 1) == 0)
                        {
                            UButton leftButton = null;
                            foreach (KeyValuePair<UButton, UButton> pair in mapBetweenLeftRightButton)
                            {
                                if (Object.ReferenceEquals(pair.Value, button))
                                {
                                    leftButton = pair.Key;
                                    break;
                                }
                            }

                            if (leftButton != null)
                            {
                                retValList.Add(leftButton);
                            }
                        }
                        else
                        {
                            retValList.Add(button);
                        }
                    }
                    else
                    {
                        retValList.Add(button);
                    }
                }
            }

            return retValList;
        }

        /// <summary>
        /// 设置按键的颜色
        /// </summary>
        private void SetButtonStatus()
        {
            // Recomputes the highlight of each registered modifier from IsCommonKeyOn for its key;
            // every button in one entry gets the same state.
            foreach (KeyValuePair<short, IList<UButton>> pair in UFormKeyboardMini.combinationVKButtonsMap)
            {
                bool isHightLight = IsCommonKeyOn(pair.Key);
                foreach (var kb in pair.Value)
                {
                    kb.IsHightLight = isHightLight;
                }
            }

            this.SetButtonText();
        }

        /// <summary>
        /// Mirrors a physical key event on the panel currently shown: the numeric pad when it is
        /// visible, otherwise the main keys. An event that matches no button changes nothing.
        /// </summary>
        private void SetButtonStatus(KeyExEventArgs args, bool isDown)
        {
            IList<UButton> buttonList = FindButtonList(this.palNum.Visible ? this.palNum : this.palKey, args);
            if (buttonList.Count <= 0)
            {
                return;
            }

            // The special-key lookup uses the raw KeyValue, not the folded code FindButtonList
            // matched on.
            short vc = (short)args.KeyValue;
            if (UFormKeyboardMini.specialVKButtonsMap.ContainsKey(vc))
            {
                // A special key such as Caps Lock flips its highlight once per release and ignores
                // key down; only the first button registered for it changes.
                if (isDown == false)
                {
                    // 按键抬起变色
                    // 切换状态
                    UButton theButton = UFormKeyboardMini.specialVKButtonsMap[vc][0];
                    theButton.IsHightLight = !theButton.IsHightLight;
                }
            }
            else
            {
                // Ordinary keys stay lit while held: true on key down, false on key up.
                foreach (UButton b in buttonList)
                {
                    b.IsHightLight = isDown;
                } 
            }

            this.SetButtonText();

        }

        private void SetButtonText()
        {
        }

        /// <summary>
        /// Turns a button into synthetic input. A code in the combination map works as a latch:
        /// while the button is not highlighted a click sends only key down, and while it is
        /// highlighted the next click sends key up, so a modifier can stay held across later
        /// clicks. Any other code gets a full press, down then up.
        /// </summary>
        private void SendKeyCommand(UButton keyButton)
        {
            short vc = keyButton.VKCode;
            if (UFormKeyboardMini.combinationVKButtonsMap.ContainsKey(vc))
            {
                // 键抬起
                if (keyButton.IsHightLight)
                {
                    SendKeyUp(vc);
                }
                else
                {
                    SendKeyDown(vc);
                }
            }
            else
            {
                SendKeyDown(vc);
                SendKeyUp(vc);
            }
        }

        #region Send Key Command
        /// <summary>
        /// Sends one keyboard INPUT with only the virtual key set; leaving out KEYEVENTF_KEYUP
        /// makes it a press. The size passed is Marshal.SizeOf of one element, the per-structure
        /// size SendInput expects.
        /// </summary>
        private void SendKeyDown(short key)
        {
            // 按键按下
            Input[] inputDown = new Input[1];
            inputDown[0].type = KeyboardConstaint.INPUT_KEYBOARD;
            inputDown[0].ki.wVk = key;
            inputDown[0].ki.time = NativeMethods.GetTickCount();
            ulong sent = NativeMethods.SendInput((uint)inputDown.Length, inputDown, Marshal.SizeOf(inputDown[0]));
        }

        /// <summary>
        /// Same as SendKeyDown, except KEYEVENTF_KEYUP marks the event as a release.
        /// </summary>
        private void SendKeyUp(short key)
        {
            // 按键抬起
            Input[] inputUp = new Input[1];
            inputUp[0].type = KeyboardConstaint.INPUT_KEYBOARD;
            inputUp[0].ki.wVk = key;
            inputUp[0].ki.dwFlags = KeyboardConstaint.KEYEVENTF_KEYUP;
            inputUp[0].ki.time = NativeMethods.GetTickCount();
            ulong sent = NativeMethods.SendInput((uint)inputUp.Length, inputUp, Marshal.SizeOf(inputUp[0]));
        }
        #endregion

        #region Init Button Ctrl

        /// <summary>
        /// Derives a button's virtual-key code from its control Name, so renaming a button in the
        /// designer changes the key it sends; left and right modifier buttons share one generic
        /// code.
        /// </summary>
        private void SetButtonCtrl(UButton button)
        {
            short vkCode = 0;
            switch (button.Name)
            {
                case "btnLCTRL":
                case "btnRCTRL":
                    vkCode = KeyboardConstaint.VK_CONTROL;
                    break;
                case "btnLSHFT":
                case "btnRSHFT":
                    vkCode = KeyboardConstaint.VK_SHIFT;
                    break;
                case "btnLALT":
                case "btnRALT":
                    vkCode = KeyboardConstaint.VK_MENU;
                    break;
                case "btnLW":
                case "btnRW":
                    vkCode = KeyboardConstaint.VK_LWIN;
                    break;
                case "btnESC":
                    vkCode = KeyboardConstaint.VK_ESCAPE;
                    break;
                case "btnTAB":
                    vkCode = KeyboardConstaint.VK_TAB;
                    break;
                case "btnF1":
                    vkCode = KeyboardConstaint.VK_F1;
                    break;
                case "btnF2":
                    vkCode = KeyboardConstaint.VK_F2;
                    break;
                case "btnF3":
                    vkCode = KeyboardConstaint.VK_F3;
                    break;
                case "btnF4":
                    vkCode = KeyboardConstaint.VK_F4;
                    break;
                case "btnF5":
                    vkCode = KeyboardConstaint.VK_F5;
                    break;
                case "btnF6":
                    vkCode = KeyboardConstaint.VK_F6;
                    break;
                case "btnF7":
                    vkCode = KeyboardConstaint.VK_F7;
                    break;
                case "btnF8":
                    vkCode = KeyboardConstaint.VK_F8;
                    break;
                case "btnF9":
                    vkCode = KeyboardConstaint.VK_F9;
                    break;
                case "btnF10":
                    vkCode = KeyboardConstaint.VK_F10;
                    break;
                case "btnF11":
                    vkCode = KeyboardConstaint.VK_F11;
                    break;
                case "btnF12":
                    vkCode = KeyboardConstaint.VK_F12;
                    break;
                case "btnWave":
                    vkCode = KeyboardConstaint.VK_OEM_3;
                    break;
                case "btnSem":
                    vkCode = KeyboardConstaint.VK_OEM_1;
                    break;
                case "btnQute":
                    vkCode = KeyboardConstaint.VK_OEM_7;
                    break;
                case "btnSpace":
                    vkCode = KeyboardConstaint.VK_SPACE;
                    break;
                case "btnComma":
                    vkCode = KeyboardConstaint.VK_OEM_COMMA;
                    break;
                case "btnFullStop":
                    vkCode = KeyboardConstaint.VK_OEM_PERIOD;
                    break;
                case "btnMinus":
                    vkCode = KeyboardConstaint.VK_OEM_MINUS;
                    break;
                case "btnEqual":
                    vkCode = KeyboardConstaint.VK_OEM_PLUS;
                    break;
                case "btnLBracket":
                    vkCode = KeyboardConstaint.VK_OEM_4;
                    break;
                case "btnRBracket":
                    vkCode = KeyboardConstaint.VK_OEM_6;
                    break;
                case "btnPath":
                    vkCode = KeyboardConstaint.VK_OEM_5;
                    break;
                case "btnDivide":
                    vkCode = KeyboardConstaint.VK_OEM_2;
                    break;
                case "btnMU":
                    vkCode = KeyboardConstaint.VK_APPS;
                    break;
                case "btnPSC":
                    vkCode = KeyboardConstaint.VK_SNAPSHOT;
                    break;
                case "btnSLK":
                    vkCode = KeyboardConstaint.VK_SCROLL;
                    break;
                case "btnBRK":
                    vkCode = KeyboardConstaint.VK_PAUSE;
                    break;
                case "btnINS":
                    vkCode = KeyboardConstaint.VK_INSERT;
                    break;
                case "btnHM":
                    vkCode = KeyboardConstaint.VK_HOME;
                    break;
                case "btnPUP":
                    vkCode = KeyboardConstaint.VK_PRIOR;
                    break;
                case "btnDEL":
                    vkCode = KeyboardConstaint.VK_DELETE;
                    break;
                case "btnEND":
                    vkCode = KeyboardConstaint.VK_END;
                    break;
                case "btnPDN":
                    vkCode = KeyboardConstaint.VK_NEXT;
                    break;
                case "btnUP":
                    vkCode = KeyboardConstaint.VK_UP;
                    break;
                case "btnDN":
                    vkCode = KeyboardConstaint.VK_DOWN;
                    break;
                case "btnLA":
                    vkCode = KeyboardConstaint.VK_LEFT;
                    break;
                case "btnRA":
                    vkCode = KeyboardConstaint.VK_RIGHT;
                    break;
                case "btnNum0":
                    vkCode = KeyboardConstaint.VK_NUMPAD0;
                    break;
                case "btnNum1":
                    vkCode = KeyboardConstaint.VK_NUMPAD1;
                    break;
                case "btnNum2":
                    vkCode = KeyboardConstaint.VK_NUMPAD2;
                    break;
                case "btnNum3":
                    vkCode = KeyboardConstaint.VK_NUMPAD3;
                    break;
                case "btnNum4":
                    vkCode = KeyboardConstaint.VK_NUMPAD4;
                    break;
                case "btnNum5":
                    vkCode = KeyboardConstaint.VK_NUMPAD5;
                    break;
                case "btnNum6":
                    vkCode = KeyboardConstaint.VK_NUMPAD6;
                    break;
                case "btnNum7":
                    vkCode = KeyboardConstaint.VK_NUMPAD7;
                    break;
                case "btnNum8":
                    vkCode = KeyboardConstaint.VK_NUMPAD8;
                    break;
                case "btnNum9":
                    vkCode = KeyboardConstaint.VK_NUMPAD9;
                    break;
                case "btnNLK":
                    vkCode = KeyboardConstaint.VK_NUMLOCK;
                    break;
                case "btnNumDivide":
                    vkCode = KeyboardConstaint.VK_DIVIDE;
                    break;
                case "btnMultiply":
                    vkCode = KeyboardConstaint.VK_MULTIPLY;
                    break;
                case "btnNumPlus":
                    vkCode = KeyboardConstaint.VK_ADD;
                    break;
                case "btnNumMinus":
                    vkCode = KeyboardConstaint.VK_SUBTRACT;
                    break;
                case "btnDot":
                    vkCode = KeyboardConstaint.VK_OEM_PERIOD;
                    break;
                case "btnNumDot":
                    vkCode = KeyboardConstaint.VK_DECIMAL;
                    break;
                case "btnEnt":
                case "btnNumEnt":
                    vkCode = KeyboardConstaint.VK_RETURN;
                    break;
                case "btnCap":
                    vkCode = KeyboardConstaint.VK_CAPITAL;
                    break;
                case "btnBack":
                case "btnNumBack":
                    vkCode = KeyboardConstaint.VK_BACK;
                    break;
                case "btnMode":
                case "btnNumMode":
                    vkCode = KeyboardConstaint.VK_NUMLOCK;
                    break;
                case "btnClose":
                    vkCode = 257;//开发人员与平台约定的键码
                    break;
                // The four amount buttons get codes 126 to 129, which ButtonOnClick expands into
                // digit sequences instead of sending them as keys.
                case "btnNum10":
                    vkCode = 126;
                    break;
                case "btnNum50":
                    vkCode = 127;
                    break;
                case "btnNum100":
                    vkCode = 128;
                    break;
                case "btnNum20":
                    vkCode = 129;
                    break;
                default:
                    // Fallback for single-character key names: "Num" is removed, and a name of
                    // exactly four characters yields the code of its last character. For example
                    // "btnQ" gives 'Q' = 81, the virtual-key code for Q, and "btn7" gives '7' =
                    // 55; any other length gives -1.
                    string value = button.Name.Replace("Num", "");
                    if (value.Length == 4)
                    {
                        vkCode = (short)value[3];
                    }
                    else
                    {
                        vkCode = -1;
                    }

                    break;
            }

            // The code is stored on the button, where ButtonOnClick, SendKeyCommand and
            // FindButtonList read it.
            button.VKCode = vkCode;
        }

        #endregion
        #endregion
    }
}
