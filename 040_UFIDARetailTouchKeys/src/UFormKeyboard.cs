/*
 * Implements an on-screen touch keyboard form that turns taps on its buttons into key presses. At
 * construction, each button on the letter and numeric panels gets a virtual-key code worked out
 * from its control name. Every tap then goes through ButtonOnClick, which switches the input mode,
 * toggles Caps Lock, expands the preset amount keys into digit sequences, or sends the single key.
 * A global UserActivityHook reports hardware key and mouse activity. FindButtonList maps a
 * reported key, reduced to generic modifier codes, back to the buttons that carry the same code.
 * The InputMode, LastMinStyle and FormPosition setters share the form's size, region and title-bar
 * state: InputMode shows or hides the numeric pad, FormPosition switches between the full centered
 * keyboard and a small docked bar, and LastMinStyle picks how that bar looks and then reapplies
 * FormPosition.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using UFIDA.Retail.HookEx;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.Components;
using UFIDA.Retail.TouchKeys.Properties;


namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    /// 触摸屏键盘
    /// </summary>
    public partial class UFormKeyboard : System.Windows.Forms.Form
    {
        /// <summary>
        /// Global keyboard and mouse hook created in the constructor; its events are attached and
        /// detached through HookEvents.
        /// </summary>
        private UserActivityHook hook;
        private int lParam;
        /// <summary>
        /// Backing field for LastMinStyle; its default of 0 means the title-bar docking style until
        /// something else is assigned.
        /// </summary>
        private int _LastMinStyle;
        /// <summary>
        /// Last value given to FormPosition; LastMinStyle reapplies it so a style change takes
        /// effect on the current docking state.
        /// </summary>
        private KeyBoardPosition formPosition;
        /// <summary>
        /// Backing field for InputMode; FormPosition also reads it directly to choose the centered
        /// width.
        /// </summary>
        private InputMode inputMode;
        /// <summary>
        /// Static, so it is shared by every keyboard instance and replaced each time one is
        /// constructed; it maps a virtual-key code to the buttons that show that lock key, and the
        /// constructor puts only Caps Lock in it.
        /// </summary>
        private static IDictionary<short, IList<UButton>> specialVKButtonsMap;
        /// <summary>
        /// Static map from a virtual-key code to its buttons; FindButtonList returns an entry from
        /// here before searching a panel, and SetButtonStatus walks every entry to set highlights.
        /// The constructor creates it empty.
        /// </summary>
        private static IDictionary<short, IList<UButton>> combinationVKButtonsMap;
        private IContainer components;
        private Panel palKey;
        private Panel palNum;
        private UButton btnNum7;
        private UButton btnNumMode;
        private UButton btnNum100;
        private UButton btnNum9;
        private UButton btnNum8;
        private UButton btnNum50;
        private UButton btnNum6;
        private UButton btnNum5;
        private UButton btnNum4;
        private UButton btnNum0;
        private UButton btnNum1;
        private UButton btnNum2;
        private UButton btnNum3;
        private UButton btnNum20;
        private UButton btnNumDot;
        private UButton btnNum10;
        private UButton btnNumMinus;
        private UButton btnNumBack;
        private UButton btnNumEnt;
        private UButton btn1;
        private UButton btnMode;
        private UButton btn0;
        private UButton btn9;
        private UButton btn8;
        private UButton btn7;
        private UButton btn6;
        private UButton btn5;
        private UButton btn4;
        private UButton btn3;
        private UButton btn2;
        private UButton btnO;
        private UButton btnI;
        private UButton btnU;
        private UButton btnY;
        private UButton btnT;
        private UButton btnR;
        private UButton btnE;
        private UButton btnW;
        private UButton btnQ;
        private UButton btnCap;
        private UButton btnP;
        private UButton btnK;
        private UButton btnL;
        private UButton btnJ;
        private UButton btnH;
        private UButton btnG;
        private UButton btnF;
        private UButton btnD;
        private UButton btnS;
        private UButton btnA;
        private UButton btnDot;
        private UButton btnBack;
        private UButton btnM;
        private UButton btnN;
        private UButton btnB;
        private UButton btnV;
        private UButton btnC;
        private UButton btnX;
        private UButton btnZ;
        private UButton btnEnt;
        private Timer ActiveTimer;
        private Panel palTitle;
        private UButton btnClose;
        private UButton btnTitle;
        private UButton uButton1;
        private UButton uButton2;

        /// <summary>
        /// Builds the form, assigns key codes to the panel buttons, wires their clicks, syncs the
        /// Caps Lock highlight and starts listening to the global hook.
        /// </summary>
        public UFormKeyboard()
        {
            // User painting plus double buffering in WM_PAINT reduces flicker when the many custom
            // buttons redraw.
            SetStyle(ControlStyles.UserPaint, true);
            SetStyle(ControlStyles.DoubleBuffer, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            InitializeComponent();
            ApplyUIText();
            // The mode and Caps labels come from localized text and are cut to at most three
            // characters, so a label such as a five-letter word keeps only its first three
            // letters.
            if (btnMode.Text.Length > 3)
            {
                btnMode.Text = btnMode.Text.Substring(0, 3);
            }
            if (btnNumMode.Text.Length > 3)
            {
                btnNumMode.Text = btnNumMode.Text.Substring(0, 3);
            }
            if (btnCap.Text.Length > 3)
            {
                btnCap.Text = btnCap.Text.Substring(0, 3);
            }

            // Width is fixed before the center point is computed, because the centered location
            // depends on it.
            Width = FORM_WIDTH;
            // Centers the full keyboard on the primary screen; rect is a field initializer, so it
            // is already filled before this body runs. With a 1024-pixel screen and an 800-pixel
            // form, X is (1024 - 800) / 2 = 112.
            LastMaxLocation = new Point((rect.Width - Width) / 2, (rect.Height - Height) / 2);
            specialVKButtonsMap = new Dictionary<short, IList<UButton>>();
            combinationVKButtonsMap = new Dictionary<short, IList<UButton>>();

            // Caps Lock is the only lock key registered here, and btnCap is its only button.
            IList<UButton> lockButtons = new List<UButton>();
            lockButtons.Add(btnCap);
            specialVKButtonsMap.Add(KeyboardConstaint.VK_CAPITAL, lockButtons);


            // Only direct children of palKey and palNum are wired; buttons inside palTitle (the
            // close and title buttons) get no key code or click handler from these loops.
            foreach (Control control in palKey.Controls)
            {
                UButton button = control as UButton;
                if (button != null)
                {
                    // The key code must be set before any click can happen, because ButtonOnClick
                    // branches entirely on VKCode.
                    SetButtonCtrl(button);
                    button.Click += new System.EventHandler(ButtonOnClick);
                }
            }

            foreach (Control control in palNum.Controls)
            {
                UButton button = control as UButton;
                if (button != null)
                {
                    SetButtonCtrl(button);
                    button.Click += new System.EventHandler(ButtonOnClick);
                }
            }

            // The highlight is read from the real Caps Lock state, so the keyboard opens matching
            // the hardware lock.
            SetCapitalButtonStatus();
            hook = new UserActivityHook(true, true);
            // The hook events are attached only after all buttons have their codes, so a key
            // reported by the hook can already be matched by VKCode.
            HookEvents(true);
        }

        private void FormKeyboard_Load(object sender, EventArgs e)
        {
            // Records this form's window handle in parentHwnd; the handle exists by the time Load
            // fires.
            parentHwnd.Add(this.Handle);
        }

        /// <summary>
        /// Mirrors the system Caps Lock state onto btnCap's highlight; it is called again after
        /// each Caps or NumLock tap so the highlight follows the toggle.
        /// </summary>
        private void SetCapitalButtonStatus()
        {
            if (Control.IsKeyLocked(Keys.Capital))
            {
                btnCap.IsHightLight = true;
            }
            else
            {
                btnCap.IsHightLight = false;
            }
        }

        /// <summary>
        /// Attaches the three hook handlers when true and detaches them when false. Removal with a
        /// new delegate works because delegates compare by target and method. Calling it twice with
        /// true attaches each handler twice.
        /// </summary>
        private void HookEvents(bool hook)
        {
            if (hook)
            {
                this.hook.KeyDown += new EventHandler<KeyExEventArgs>(HookOnGlobalKeyDown);
                this.hook.KeyUp += new EventHandler<KeyExEventArgs>(HookOnGlobalKeyUp);
                this.hook.MouseActivity += new System.EventHandler<UFIDA.Retail.HookEx.MouseExEventArgs>(this.HookOnMouseActivity);
            }
            else
            {
                this.hook.KeyDown -= new EventHandler<KeyExEventArgs>(HookOnGlobalKeyDown);
                this.hook.KeyUp -= new EventHandler<KeyExEventArgs>(HookOnGlobalKeyUp);
                this.hook.MouseActivity -= new System.EventHandler<UFIDA.Retail.HookEx.MouseExEventArgs>(this.HookOnMouseActivity);
            }
        }

        /// <summary>
        /// 最小化停靠样式：0-标题条 其他-图标按钮
        /// </summary>
        public int LastMinStyle
        {
            // Only a real change rebuilds btnTitle, so assigning the current value, including 0 at
            // startup, does nothing.
            get { return _LastMinStyle; }
            set
            {
                if (value != _LastMinStyle)
                {
                    _LastMinStyle = value;

                    // Style 0 turns btnTitle into a 129×27 bar with the image before the text; any
                    // other value makes it a 52×52 icon with the image above the text. In both
                    // cases it stays hidden until the Bottom position shows it.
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
                        this.btnTitle.VKCode = ((short)(0));
                    }
                    else
                    {
                        this.btnTitle.AutoSizeWithBackgroudImage = false;
                        this.btnTitle.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.ForeColor = System.Drawing.Color.White;
                        this.btnTitle.Size = new System.Drawing.Size(52, 52);
                        this.btnTitle.BackgroundImage = global::UFIDA.Retail.TouchKeys.Properties.Resources.btnTitle2;
                        this.btnTitle.BorderColor = System.Drawing.SystemColors.ControlText;
                        this.btnTitle.BorderSize = 0F;
                        this.btnTitle.GroupName = "";
                        this.btnTitle.HightLightBackColor = System.Drawing.SystemColors.Control;
                        this.btnTitle.HightLightBackgroundImage = null;
                        this.btnTitle.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
                        this.btnTitle.HightLightFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.HightLightForeColor = System.Drawing.Color.White;
                        this.btnTitle.Image = global::UFIDA.Retail.TouchKeys.Properties.Resources.lbIconKeyboard;
                        this.btnTitle.IsHightLight = false;
                        this.btnTitle.IsLinearGradientBack = false;
                        this.btnTitle.IsRoundCorner = false;
                        this.btnTitle.LinearGradientFrontColor = System.Drawing.Color.White;
                        this.btnTitle.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                        this.btnTitle.LinearGradientScale = 1F;
                        this.btnTitle.Location = new System.Drawing.Point(133, 3);
                        this.btnTitle.MouseDownBackColor = System.Drawing.SystemColors.Control;
                        this.btnTitle.MouseDownBackgroundImage = global::UFIDA.Retail.TouchKeys.Properties.Resources.btnTitle2_a;
                        this.btnTitle.MouseDownFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        this.btnTitle.MouseDownForeColor = System.Drawing.Color.Black;
                        this.btnTitle.MouseEnterBackgroundImage = null;
                        this.btnTitle.TabIndex = 2;
                        this.btnTitle.TextImagePadding = 0;
                        this.btnTitle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
                        this.btnTitle.Title = "";
                        this.btnTitle.ToolTips = "";
                        this.btnTitle.UseVisualStyleBackColor = false;
                        this.btnTitle.Visible = false;
                        this.btnTitle.VKCode = ((short)(0));
                    }
                    // Reassigning the stored position reruns the FormPosition setter, so the
                    // form's size, region and location follow the new style at once.
                    FormPosition = this.formPosition;
                }
            }
        }

        /// <summary>
        /// 是否显示标题栏
        /// </summary>
        public bool ShowTitle
        {
            get { return showTitle; }
            set
            {
                // The height changes only when the value actually flips; with a 22-pixel title
                // panel, hiding it makes the form 22 pixels shorter than FORM_HEIGHT.
                if (showTitle != value)
                {
                    palTitle.Visible = value;
                    if (value)
                    {
                        this.Height = FORM_HEIGHT;
                    }
                    else
                    {
                        this.Height = FORM_HEIGHT - palTitle.Height;
                    }
                }
                showTitle = value;
            }
        }
        /// <summary>
        /// Height given to palTitle when the keyboard is centered; the Bottom position instead
        /// stretches palTitle to the whole form height.
        /// </summary>
        private int TITLE_HEIGHT = 22;
        private bool showTitle = true;
        private IntPtr lastActiveHwnd = IntPtr.Zero;
        /// <summary>
        /// Location used by the Center position; the constructor sets it to the middle of the
        /// primary screen.
        /// </summary>
        private Point LastMaxLocation = new Point(0, 0);
        /// <summary>
        /// Location used by the Bottom position; that case recomputes it from the working area
        /// before moving the form, so a value stored through MinLocation holds only until then.
        /// </summary>
        private Point LastMinLocation = new Point(0, 0);
        private List<nint> parentHwnd = new List<nint>();
        /// <summary>
        /// Bounds of the primary screen, captured once when the form is created; the Bottom case
        /// declares a local of the same name that hides this field.
        /// </summary>
        private Rectangle rect = Screen.PrimaryScreen.Bounds;

        /// <summary>
        /// 工作区模式：中、英、数字
        /// </summary>
        public InputMode InputMode
        {
            // Setting the mode switches the language, updates the mode label, shows or hides the
            // numeric pad and then rebuilds the window region.
            get
            {
                return inputMode;
            }
            set
            {
                inputMode = value;
                switch (inputMode)
                {
                    case InputMode.Chinese:
                        btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0001;
                        Language.SetCNLanguage();

                        //隐藏数字键盘
                        if (palNum.Visible)
                        {
                            palNum.Visible = false;
                            palNum.Dock = System.Windows.Forms.DockStyle.Right;
                            this.Width = NUM_FORM_WIDTH;
                            btnClose.Location = new Point(FORM_WIDTH - btnClose.Width - 1, 1);
                        }
                        break;
                    case InputMode.Numeric:
                        btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0002;
                        Language.SetEngLanguage();
                        //显示数字键盘
                        if (!palNum.Visible)
                        {
                            palNum.Visible = true;
                            palNum.Dock = System.Windows.Forms.DockStyle.Left;
                            this.Width = NUM_FORM_WIDTH;
                            btnClose.Location = new Point(NUM_FORM_WIDTH - btnClose.Width - 1, 1);
                        }
                        break;
                    // English and any other value hide the pad and restore the standard width
                    // without checking whether the pad was showing.
                    default:
                        btnMode.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0003;
                        Language.SetEngLanguage();
                        palNum.Visible = false;
                        palNum.Dock = System.Windows.Forms.DockStyle.Right; ;
                        this.Width = FORM_WIDTH;
                        btnClose.Location = new Point(FORM_WIDTH - btnClose.Width - 1, 1);
                        break;
                }
                // The localized mode label is cut to three characters, as in the constructor.
                if (btnMode.Text.Length > 3)
                {
                    btnMode.Text = btnMode.Text.Substring(0, 3);
                }
                // The region is reset to a plain rectangle of the new size; without this, a
                // rounded 52×52 region left over from the docked icon would clip the full
                // keyboard.
                Region = new Region(new Rectangle(new Point(0, 0), new Size(Width, Height)));
            }
        }

        /// <summary>
        /// 导航栏位置
        /// </summary>
        public KeyBoardPosition FormPosition
        {
            get
            {
                return formPosition;
            }
            set
            {
                // The value is stored before the switch so LastMinStyle can reapply it later; any
                // value other than Center or Bottom only stores it.
                formPosition = value;
                switch (value)
                {
                    case KeyBoardPosition.Center:
                        // Center restores the full keyboard: the title bar is a normal 22-pixel
                        // strip with btnTitle hidden, the width follows the numeric pad in Numeric
                        // mode, and the rectangular region undoes any rounded shape.
                        btnTitle.Dock = DockStyle.None;
                        palTitle.Height = TITLE_HEIGHT;
                        btnTitle.Visible = false;
                        if (inputMode == InputMode.Numeric)
                        {
                            Width = this.palNum.Width;
                        }
                        else
                        {
                            Width = FORM_WIDTH;
                        }
                        ShowTitle = true;
                        Height = FORM_HEIGHT;
                        Region = new Region(new Rectangle(new Point(0, 0), new Size(Width, Height)));
                        Location = this.LastMaxLocation;
                        // The close button is placed 1 pixel from the right and 1 from the top of
                        // whatever width was chosen above.
                        btnClose.Location = new Point(Width - btnClose.Width - 1, 1);
                        break;
                    case KeyBoardPosition.Bottom:
                        // Bottom collapses the form into the docked bar or icon chosen by
                        // LastMinStyle.
                        if (LastMinStyle == 0)
                        {
                            btnTitle.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0005;
                            // The title text is measured in the button's font; if it needs more
                            // than 129 pixels, the image is dropped and the width becomes the text
                            // width truncated to an int, so 150.6 gives 150.
                            var textSizeF = CreateGraphics().MeasureString(btnTitle.Text, btnTitle.Font);
                            if (textSizeF.Width > 129)
                            {
                                btnTitle.Image = null;
                                Width = (int)textSizeF.Width;
                            }
                            else
                            {
                                Width = 129;
                            }
                            Height = 27;
                            Region = new Region(new Rectangle(new Point(0, 0), new Size(Width, Height)));
                            // Docks at the left edge with its bottom on the working area's bottom;
                            // with a working-area height of 1040, Y is 1040 - 27 = 1013.
                            LastMinLocation = new Point(0, Screen.PrimaryScreen.WorkingArea.Height - Height);
                        }
                        else
                        {
                            Width = 52;
                            Height = 52;
                            btnTitle.Text = UFIDA_Retail_TouchKeys.RES_STR_INFO_0006;
                            // The icon sits 4 pixels from the left and 2 above the working area's
                            // bottom; with a height of 1040, Y is 1040 - 52 - 2 = 986.
                            LastMinLocation = new Point(4, Screen.PrimaryScreen.WorkingArea.Height - Height - 2);

                            //导航条区域
                            int edgeWidth = 2;
                            // Builds a rounded-rectangle outline from four 2×2 corner arcs
                            // (top-left 180°, top-right 270°, bottom-right 0°, bottom-left 90°),
                            // each inset by 1 pixel. With a 52-pixel client area, the right arcs
                            // start at X = 52 - 2 - 1 = 49.
                            GraphicsPath path = new GraphicsPath();
                            Rectangle rect = ClientRectangle;
                            Rectangle roundRect = new Rectangle(rect.Location, new Size(edgeWidth, edgeWidth));
                            //左上角圆角
                            roundRect.X = 1;
                            roundRect.Y = 1;
                            path.AddArc(roundRect, 180, 90);

                            //右上角圆角
                            roundRect.X = rect.Right - edgeWidth - 1;
                            path.AddArc(roundRect, 270, 90);

                            //右下角圆角
                            roundRect.X = rect.Right - edgeWidth - 1;
                            roundRect.Y = rect.Bottom - edgeWidth - 1;
                            path.AddArc(roundRect, 0, 90);

                            //左下角角
                            roundRect.X = ClientRectangle.Left + 1;
                            roundRect.Y = ClientRectangle.Bottom - edgeWidth - 1;
                            path.AddArc(roundRect, 90, 90);
                            path.CloseFigure();
                            // The window is clipped to this outline; the InputMode and Center
                            // paths later replace it with a rectangle.
                            Region = new Region(path);
                        }
                        // palTitle fills the whole small form and btnTitle is docked to fill it,
                        // so the visible bar or icon is just the title button.
                        palTitle.Height = this.Height;
                        btnTitle.Visible = true;
                        ShowTitle = true;
                        btnTitle.Dock = System.Windows.Forms.DockStyle.Fill;
                        Location = LastMinLocation;
                        break;
                }
            }
        }

        /// <summary>
        /// 导航条最小化后的位置
        /// </summary>
        public System.Drawing.Point MinLocation
        {
            set
            {
                LastMinLocation = value;
            }
        }

        #region 键盘按钮控制

        /// <summary>
        /// Gives a button its virtual-key code from its control name. Left and right variants of
        /// Ctrl, Shift, Alt and Windows share one generic code, which matches how FindButtonList
        /// reduces hardware keys. btnDot and btnFullStop both get the main-keyboard period, while
        /// btnNumDot gets the numpad decimal.
        /// </summary>
        private void SetButtonCtrl(UButton button)
        {
            short vkCode = 0;
            bool isFindCode = true;
            switch (button.Name)
            {
                #region KEY BOARD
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
                // Both mode buttons carry the NumLock code, and ButtonOnClick treats that code as
                // a mode switch.
                case "btnMode":
                case "btnNumMode":
                    vkCode = KeyboardConstaint.VK_NUMLOCK;
                    break;
                #endregion 
                case "btnClose":
                    vkCode = 257;
                    break;
                #region Number
                // The four preset amount buttons get 126–129, which ButtonOnClick checks before
                // sending anything and turns into digit sequences.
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
                #endregion
                default:
                    isFindCode = false;
                    break;
            }
            // Names not listed fall back to a name-based rule: every "Num" is removed, and if four
            // characters remain, the last one becomes the code. "btnQ" gives 'Q' (81) and "btn5"
            // gives '5' (53), matching the letter and digit key codes. A name such as "uButton1"
            // keeps eight characters and gets -1.
            if (!isFindCode)
            {
                string numText = button.Name.Replace("Num", "");
                if (numText.Length == 4)
                {
                    vkCode = (short)numText[3];
                }
                else
                {
                    vkCode = -1;
                }
            }
            button.VKCode = vkCode;
        }
        #endregion
       
        /// <summary>
        /// 点击虚拟键盘按钮调用
        /// </summary>
        private void ButtonOnClick(object sender, System.EventArgs e)
        {
            // Anything other than a UButton sender is ignored.
            UButton button = sender as UButton;
            if(button == null) return;

            # region CHANGE INPUT MODE BY CLICK NUMLOCK
            // A NumLock-coded tap toggles the mode: English or Chinese goes to Numeric, and
            // Numeric goes to English. Because there is no return here, the same tap then reaches
            // the final SendKeyCommand and the NumLock key is sent as well.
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
                SetCapitalButtonStatus();
            }
            #endregion
            // The Caps key is sent first and the highlight is read afterwards, so btnCap reflects
            // the lock state after the toggle.
            if (button.VKCode == KeyboardConstaint.VK_CAPITAL)
            {
                SendKeyCommand(button);
                SetCapitalButtonStatus();
                return;
            }

            // Preset amounts are typed as numpad digits in order: 126 sends 1,0; 127 sends 5,0;
            // 128 sends 1,0,0; 129 sends 2,0. Each one returns so its own code is never sent.
            if (button.VKCode == 126)
            {
                SendKeyCommand(btnNum1);
                SendKeyCommand(btnNum0);
                return;
            }
            
            if (button.VKCode == 127)
            {
                SendKeyCommand(btnNum5);
                SendKeyCommand(btnNum0);
                return;
            }

            if (button.VKCode == 128)
            {
                SendKeyCommand(btnNum1);
                SendKeyCommand(btnNum0);
                SendKeyCommand(btnNum0);
                return;
            }

            if (button.VKCode == 129)
            {
                SendKeyCommand(btnNum2);
                SendKeyCommand(btnNum0);
                return;
            }

            // Every other button, including btnClose with code 257, is sent as its own key.
            SendKeyCommand(button);
        }

        /// <summary>
        /// 根据硬件键盘查找对应的按键列表
        /// </summary>
        private IList<UButton> FindButtonList(Control control, KeyExEventArgs args)
        {
            // Left and right Ctrl, Shift and Alt, and the right Windows key, are reduced to the
            // single codes SetButtonCtrl gives both variants, so either physical key finds the
            // same buttons.
            short keyValue = (short)args.KeyValue;
            if (keyValue == KeyboardConstaint.VK_LCONTROL || keyValue == KeyboardConstaint.VK_RCONTROL)
            {
                keyValue = KeyboardConstaint.VK_CONTROL;
            }
            else if (keyValue == KeyboardConstaint.VK_LSHIFT || keyValue == KeyboardConstaint.VK_RSHIFT)
            {
                keyValue = KeyboardConstaint.VK_SHIFT;
            }
            else if (keyValue == KeyboardConstaint.VK_LMENU || keyValue == KeyboardConstaint.VK_RMENU)
            {
                keyValue = KeyboardConstaint.VK_MENU;
            }
            else if (keyValue == KeyboardConstaint.VK_RWIN)
            {
                keyValue = KeyboardConstaint.VK_LWIN;
            }

            // A registered combination key returns the list stored in the static map itself, not a
            // new list, and the panel is not searched.
            if (combinationVKButtonsMap.ContainsKey(keyValue))
            {
                return combinationVKButtonsMap[keyValue];
            }

            // Otherwise a new list is built from the direct UButton children of the given control
            // whose VKCode equals the reduced key; nested controls are not searched, and the list
            // is empty when nothing matches.
            IList<UButton> ret = new List<UButton>();
            foreach (Control ctrl in control.Controls)
            {
                UButton btn = ctrl as UButton;
                if (btn != null)
                {
                    short vkCode = btn.VKCode;
                    if (vkCode == keyValue)
                    {
                        IDictionary<UButton, UButton> rightCtrlMap = new Dictionary<UButton, UButton>();
                        if (rightCtrlMap.ContainsKey(btn))
                        {
                            if ((args.Flags & 0x01) == 0)
                            {
                                ret.Add(btn);
                            }
                            else
                            {
                                ret.Add(rightCtrlMap[btn]);
                            }
                        }
                        else if (rightCtrlMap.Values.Contains(btn))
                        {

                            if ((args.Flags & 0x01) == 0)
                            {
                                UButton leftButton = null;
                                foreach (KeyValuePair<UButton, UButton> pair in rightCtrlMap)
                                {
                                    if (object.ReferenceEquals(pair.Value, btn))
                                    {
                                        leftButton = pair.Key;
                                        break;
                                    }
                                }
                                if (leftButton != null)
                                {
                                    ret.Add(leftButton);
                                }
                            }
                            else
                            {
                                ret.Add(btn);
                            }
                        }
                        else
                        {
                            ret.Add(btn);
                        }
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Sets each combination key's buttons to highlighted or not according to IsCommonKeyOn for
        /// that key, then refreshes the button captions. With an empty map, only the captions are
        /// refreshed.
        /// </summary>
        private void SetButtonStatus()
        {
            // 判断组合键状态是否按下
            bool isDown = false;
            // isDown is overwritten for each key, so every key's buttons follow only that key's
            // own state.
            foreach (KeyValuePair<short, IList<UButton>> pair in combinationVKButtonsMap)
            {
                isDown = IsCommonKeyOn(pair.Key);
                foreach (UButton button in pair.Value)
                {
                    button.IsHightLight = isDown;
                }
            }
            SetButtonText();
        }
    }
}
