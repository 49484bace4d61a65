using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.TouchKeys.Properties;

namespace UFIDA.Retail.TouchKeys
{
    public partial class UFormKeyboard
    {
        private static readonly Color KeyBackColor = Color.FromArgb(232, 241, 252);
        private static readonly Color FunctionKeyBackColor = Color.FromArgb(255, 213, 152);
        private static readonly Color KeyBorderColor = Color.FromArgb(59, 97, 156);

        /// <summary>
        /// 键盘布局：标题栏（停靠条按钮、停靠/还原按钮），字母区 palKey（4 行：数字、字母、Cap、Mode、退格、回车），
        /// 数字区 palNum（7 8 9 退格 10 / 4 5 6 - 20 / 1 2 3 . 50 / 0 Mode 回车 100）。
        /// 按钮的键码由构造函数按按钮名称设定，所以名称须与 SetButtonCtrl 中的一致。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.palTitle = new Panel();
            this.btnTitle = new UButton();
            this.btnClose = new UButton();
            this.palKey = new Panel();
            this.palNum = new Panel();
            this.ActiveTimer = new Timer(this.components);
            this.palTitle.SuspendLayout();
            this.palKey.SuspendLayout();
            this.palNum.SuspendLayout();
            this.SuspendLayout();
            // 
            // palTitle
            // 
            this.palTitle.BackColor = Color.FromArgb(154, 187, 234);
            this.palTitle.Controls.Add(this.btnTitle);
            this.palTitle.Controls.Add(this.btnClose);
            this.palTitle.Dock = DockStyle.Top;
            this.palTitle.Name = "palTitle";
            this.palTitle.Size = new Size(FORM_WIDTH, TITLE_HEIGHT);
            this.palTitle.TabIndex = 0;
            this.palTitle.Paint += new PaintEventHandler(this.palTitle_Paint);
            this.palTitle.MouseClick += new MouseEventHandler(this.palTitle_MouseClick);
            this.palTitle.MouseLeave += new System.EventHandler(this.palTitle_MouseLeave);
            this.palTitle.MouseHover += new System.EventHandler(this.palTitle_MouseHover);
            this.palTitle.MouseMove += new MouseEventHandler(this.palTitle_MouseMove);
            // 
            // btnTitle：停靠在底部时的停靠条，单击还原键盘
            // 
            this.btnTitle.BackgroundImage = Resources.keyBar;
            this.btnTitle.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnTitle.BorderSize = 0F;
            this.btnTitle.Font = new Font("宋体", 9.5F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.btnTitle.ForeColor = SystemColors.ActiveCaptionText;
            this.btnTitle.Image = Resources.btnTitle;
            this.btnTitle.Location = new Point(1, 1);
            this.btnTitle.Name = "btnTitle";
            this.btnTitle.Size = new Size(129, 27);
            this.btnTitle.TabIndex = 1;
            this.btnTitle.TextImagePadding = 5;
            this.btnTitle.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnTitle.Visible = false;
            this.btnTitle.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // btnClose：停靠到底部 / 还原到中间
            // 
            this.btnClose.BackgroundImage = Resources.keyBtnclose;
            this.btnClose.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnClose.BorderColor = KeyBorderColor;
            this.btnClose.MouseDownBackgroundImage = Resources.keyBtnclose_a;
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new Size(20, 20);
            this.btnClose.Location = new Point(FORM_WIDTH - this.btnClose.Width - 1, 1);
            this.btnClose.TabIndex = 2;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // palKey
            // 
            this.palKey.BackgroundImage = Resources.keyBgLetter;
            this.palKey.BackgroundImageLayout = ImageLayout.Stretch;
            this.palKey.Dock = DockStyle.Fill;
            this.palKey.Name = "palKey";
            this.palKey.TabIndex = 1;
            string[] digits = { "1", "2", "3", "4", "5", "6", "7", "8", "9", "0" };
            for (int i = 0; i < digits.Length; i++)
            {
                this.AddKey(this.palKey, "btn" + digits[i], 4 + 54 * i, 2, 52, 38, Resources.keyBtn, Resources.keyBtn_a, false);
            }
            this.btnBack = this.AddKey(this.palKey, "btnBack", 544, 2, 46, 38, Resources.keyBtnOrange, Resources.keyBtnOrange_a, true);
            string[] letters = { "QWERTYUIOP", "ASDFGHJKL", "ZXCVBNM" };
            for (int row = 0; row < letters.Length; row++)
            {
                for (int i = 0; i < letters[row].Length; i++)
                {
                    this.AddKey(this.palKey, "btn" + letters[row][i], 4 + 54 * (row == 0 ? i : i + 1), 42 + 40 * row, 52, 38, Resources.keyBtn, Resources.keyBtn_a, false);
                }
            }
            this.btnEnt = this.AddKey(this.palKey, "btnEnt", 544, 42, 46, 78, Resources.keyBtnEnter, Resources.keyBtnEnter_a, true);
            this.btnCap = this.AddKey(this.palKey, "btnCap", 4, 82, 52, 38, Resources.keyBtnCaps, Resources.keyBtnCaps_a, true);
            this.btnCap.HightLightBackgroundImage = Resources.keyBtnCaps_h;
            this.btnMode = this.AddKey(this.palKey, "btnMode", 4, 122, 52, 38, Resources.keyBtnOrange2, Resources.keyBtnOrange2_a, true);
            this.btnDot = this.AddKey(this.palKey, "btnDot", 436, 122, 52, 38, Resources.keyBtn, Resources.keyBtn_a, false);
            this.uButton1 = this.AddKey(this.palKey, "uButton1", 490, 122, 100, 38, Resources.keyBtnOrange2, Resources.keyBtnOrange2_a, true);
            this.uButton1.Image = Resources.lbIconKeyboard_min;
            this.uButton1.Visible = false;
            this.uButton1.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // palNum
            // 
            this.palNum.BackgroundImage = Resources.keyBgNum;
            this.palNum.BackgroundImageLayout = ImageLayout.Stretch;
            this.palNum.Dock = DockStyle.Right;
            this.palNum.Name = "palNum";
            this.palNum.Size = new Size(NUM_FORM_WIDTH, FORM_HEIGHT - TITLE_HEIGHT);
            this.palNum.TabIndex = 2;
            this.palNum.Visible = false;
            string[,] numKeys = {
                { "btnNum7", "btnNum8", "btnNum9", "btnNumBack", "btnNum10" },
                { "btnNum4", "btnNum5", "btnNum6", "btnNumMinus", "btnNum20" },
                { "btnNum1", "btnNum2", "btnNum3", "btnNumDot", "btnNum50" },
                { "btnNum0", "btnNumMode", "btnNumEnt", "btnNum100", "uButton2" } };
            for (int row = 0; row < 4; row++)
            {
                for (int col = 0; col < 5; col++)
                {
                    string name = numKeys[row, col];
                    bool isDigit = name.Length == 7 || name == "btnNumDot" || name == "btnNumMinus";
                    Image back = isDigit ? Resources.keyBtn : name == "btnNumEnt" ? Resources.keyBtnEnter : name == "btnNumBack" ? Resources.keyBtnOrange : name == "btnNumMode" || name == "uButton2" ? Resources.keyBtnOrange2 : Resources.keyBtnOrange3;
                    Image down = isDigit ? Resources.keyBtn_a : name == "btnNumEnt" ? Resources.keyBtnEnter_a : name == "btnNumBack" ? Resources.keyBtnOrange_a : name == "btnNumMode" || name == "uButton2" ? Resources.keyBtnOrange2_a : Resources.keyBtnOrange3_a;
                    this.AddKey(this.palNum, name, 4 + 66 * col, 2 + 40 * row, 64, 38, back, down, !isDigit);
                }
            }
            this.uButton2.Image = Resources.lbIconKeyboard_min;
            this.uButton2.Visible = false;
            this.uButton2.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // ActiveTimer：有多个宿主窗口时，随前台窗口显示或隐藏键盘
            // 
            this.ActiveTimer.Interval = 500;
            this.ActiveTimer.Tick += new System.EventHandler(this.ActiveTimer_Tick);
            // 
            // UFormKeyboard
            // 
            this.AutoScaleMode = AutoScaleMode.None;
            this.BackColor = Color.FromArgb(154, 187, 234);
            this.ClientSize = new Size(FORM_WIDTH, FORM_HEIGHT);
            this.Controls.Add(this.palKey);
            this.Controls.Add(this.palNum);
            this.Controls.Add(this.palTitle);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Name = "UFormKeyboard";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.Manual;
            this.Text = "RetailTouchKeyBoard";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.FormKeyboard_Load);
            this.Shown += new System.EventHandler(this.UFormKeyboard_Shown);
            this.LocationChanged += new System.EventHandler(this.FormKeyboard_LocationChanged);
            this.SizeChanged += new System.EventHandler(this.FormKeyboard_SizeChanged);
            this.palTitle.ResumeLayout(false);
            this.palKey.ResumeLayout(false);
            this.palNum.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// 创建一个按键，放到面板上，并存入同名的字段。
        /// </summary>
        private UButton AddKey(Panel panel, string name, int x, int y, int width, int height, Image back, Image down, bool isFunctionKey)
        {
            UButton button = new UButton();
            button.BackColor = isFunctionKey ? FunctionKeyBackColor : KeyBackColor;
            button.BackgroundImage = back;
            button.BackgroundImageLayout = ImageLayout.Stretch;
            button.BorderColor = KeyBorderColor;
            button.Font = new Font("宋体", 12F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
            button.HightLightBackColor = Color.FromArgb(255, 199, 131);
            button.HightLightBorderColor = KeyBorderColor;
            button.IsRoundCorner = true;
            button.Location = new Point(x, y);
            button.MouseDownBackColor = Color.FromArgb(254, 151, 84);
            button.MouseDownBackgroundImage = down;
            button.MouseDownBorderColor = KeyBorderColor;
            button.Name = name;
            button.Size = new Size(width, height);
            button.TabStop = false;
            panel.Controls.Add(button);
            typeof(UFormKeyboard).GetField(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(this, button);
            return button;
        }
    }
}
