using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    public class VScrollBarUserControl : UserControl
    {
        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码

        /// <summary> 
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.BarButton = new System.Windows.Forms.PictureBox();
            this.DownButton = new System.Windows.Forms.PictureBox();
            this.UpButton = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.BarButton)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.DownButton)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.UpButton)).BeginInit();
            this.SuspendLayout();
            // 
            // BarButton
            // 
            this.BarButton.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Left));
            this.BarButton.Image = UFIDA.Retail.ControlPanel.Properties.Resources.bar;
            this.BarButton.Location = new System.Drawing.Point(0, 65);
            this.BarButton.Name = "BarButton";
            this.BarButton.Size = new System.Drawing.Size(16, 16);
            this.BarButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.BarButton.TabIndex = 2;
            this.BarButton.TabStop = false;
            this.BarButton.MouseDown += new System.Windows.Forms.MouseEventHandler(this.BarButton_MouseDown);
            this.BarButton.MouseMove += new System.Windows.Forms.MouseEventHandler(this.BarButton_MouseMove);
            this.BarButton.MouseUp += new System.Windows.Forms.MouseEventHandler(this.BarButton_MouseUp);
            // 
            // DownButton
            // 
            this.DownButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.DownButton.Image = UFIDA.Retail.ControlPanel.Properties.Resources.bottom;
            this.DownButton.Location = new System.Drawing.Point(0, 114);
            this.DownButton.Name = "DownButton";
            this.DownButton.Size = new System.Drawing.Size(16, 16);
            this.DownButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.DownButton.TabIndex = 1;
            this.DownButton.TabStop = false;
            this.DownButton.MouseClick += new System.Windows.Forms.MouseEventHandler(this.DownButton_MouseClick);
            this.DownButton.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DownButton_MouseDown);
            this.DownButton.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DownButton_MouseUp);
            // 
            // UpButton
            // 
            this.UpButton.Image = UFIDA.Retail.ControlPanel.Properties.Resources.top;
            this.UpButton.Location = new System.Drawing.Point(0, 0);
            this.UpButton.Name = "UpButton";
            this.UpButton.Size = new System.Drawing.Size(16, 16);
            this.UpButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.UpButton.TabIndex = 0;
            this.UpButton.TabStop = false;
            this.UpButton.MouseClick += new System.Windows.Forms.MouseEventHandler(this.UpButton_MouseClick);
            this.UpButton.MouseDown += new System.Windows.Forms.MouseEventHandler(this.UpButton_MouseDown);
            this.UpButton.MouseUp += new System.Windows.Forms.MouseEventHandler(this.UpButton_MouseUp);
            // 
            // VScrollBarUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.BackgroundImage = UFIDA.Retail.ControlPanel.Properties.Resources.barbg;
            this.Controls.Add(this.BarButton);
            this.Controls.Add(this.DownButton);
            this.Controls.Add(this.UpButton);
            this.Name = "VScrollBarUserControl";
            this.Size = new System.Drawing.Size(16, 130);
            ((System.ComponentModel.ISupportInitialize)(this.BarButton)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.DownButton)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.UpButton)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        private PictureBox UpButton;
        private PictureBox DownButton;
        private PictureBox BarButton;

        /// <summary>BarLocationYStarted为滚动条可移动范围的起始Y坐标；
        /// BarLocationYLength为可移动滚动条的范围长度；
        /// </summary>
        private int BarLocationYStarted;
        private int BarLocationYLength;

        /// <summary>滚动条上滚动按钮的Y偏移所需要的百分率
        /// </summary>
        private float PercentageBarLocationY;
        /// <summary>
        /// 滚动条的长度
        /// </summary>
        private int length;
        public int Length
        {
            get { return length; }
            private set
            {
                length = value;
            }
        }

        /// <summary>
        /// 设置滚动条的长度
        /// </summary>
        /// <param name="length">滚动条的长度</param>
        public void SetLength(int length)
        {
            PercentageBarLocationY = (float)BarLocationYLength / length;
            Length = length;
        }

        /// <summary>
        /// 滚动条滚动一次的变化值
        /// </summary>
        private int smallChange;
        public int SmallChange
        {
            get { return smallChange; }
            private set
            {
                smallChange = value;
            }
        }

        /// <summary>
        /// 设置滚动条滚动一次的变化值
        /// </summary>
        /// <param name="smallChange">滚动条滚动一次的变化值</param>
        public void SetSmallChange(int smallChange)
        {
            SmallChange = smallChange;
        }

        /// <summary>
        /// 滚动条的当前值
        /// </summary>
        private int barValue;
        public int BarValue
        {
            get { return barValue; }
            private set
            {
                barValue = value;
            }
        }

        /// <summary>
        /// 设置滚动条的值
        /// </summary>
        /// <param name="barValue">滚动条的值</param>
        public void SetBarValue(int barValue)
        {
            barValue = barValue > 1 ? barValue : 1;
            barValue = barValue < Length ? barValue : Length;
            BarValue = barValue;
            SetBarButtonLocationY(barValue);
            OnValueChanged();
        }

        /// <summary>
        /// 检查滚动条的值的有效性
        /// </summary>
        /// <param name="barValue">滚动条的值</param>
        /// <returns>有效性检查结果</returns>
        public bool BarValueIsEffective(int barValue)
        {
            return barValue >= 1 && barValue <= Length ? true:false;
        }

        /// <summary>
        /// 根据BarValue设置滚动条的位置
        /// </summary>
        /// <param name="barValue">滚动条的值</param>
        private void SetBarButtonLocationY(int barValue)
        {
            int y = (int)(barValue * PercentageBarLocationY);
            y = y + BarLocationYStarted;
            y = y > BarLocationYStarted ? y : BarLocationYStarted;
            y = y < BarLocationYStarted + BarLocationYLength ? y : BarLocationYStarted + BarLocationYLength;
            Point point = new Point(0, y);
            BarButton.Location = point;
        }
        
        /// <summary>
        /// 验证滚动条的基本值
        /// </summary>
        /// <param name="length">滚动条的长度</param>
        /// <param name="smallChange">滚动条滚动一次的变化值</param>
        /// <param name="barValue">滚动条的当前值</param>
        public void TheDataAreEffective(int length, int smallChange, int barValue)
        {
        }


        public VScrollBarUserControl()
        {
            InitializeComponent();
        }
        /// <summary>
        /// 加载滚动条
        /// </summary>
        /// <param name="length">滚动条的长度</param>
        /// <param name="smallChange">滚动条滚动一次的变化值</param>
        /// <param name="barValue">滚动条的当前值</param>
        public void LoadVScrollBar(int length, int smallChange, int barValue)
        {
            UpButton.MouseEnter += new EventHandler(UpButton_MouseEnter);
            UpButton.MouseLeave += new EventHandler(UpButton_MouseLeave);
            UpButton.MouseDown += new MouseEventHandler(UpButton_MouseDown);
            UpButton.MouseUp += new MouseEventHandler(UpButton_MouseUp);

            DownButton.MouseEnter += new EventHandler(DownButton_MouseEnter);
            DownButton.MouseLeave += new EventHandler(DownButton_MouseLeave);
            DownButton.MouseDown += new MouseEventHandler(DownButton_MouseDown);
            DownButton.MouseUp += new MouseEventHandler(DownButton_MouseUp);

            BarButton.MouseEnter += new EventHandler(BarButton_MouseEnter);
            BarButton.MouseLeave += new EventHandler(BarButton_MouseLeave);
            BarButton.MouseDown += new MouseEventHandler(BarButton_MouseDown);
            BarButton.MouseUp += new MouseEventHandler(BarButton_MouseUp);

            //可Y轴移动滚动条的长度
            BarLocationYLength = DownButton.Location.Y - UpButton.Height - BarButton.Height;
            BarLocationYStarted = UpButton.Location.Y + UpButton.Size.Height;

            //检查数据的有效性
            TheDataAreEffective(length, smallChange, barValue);

            //设置数据.
            SetLength(length);
            SetSmallChange(smallChange);
            SetBarValue(barValue);
        }

        /// <summary>
        /// 设置滚动条移动过程中鼠标在各个对象之间移动后的效果...
        /// </summary>
        private void BarButton_MouseLeave(object sender, EventArgs e)
        {
            BarButton.Image = VScrollBarIamge.BarButton.Normal;
        }
        private void BarButton_MouseEnter(object sender, EventArgs e)
        {
            BarButton.Image = VScrollBarIamge.BarButton.Hover;
        }
        private void DownButton_MouseUp(object sender, MouseEventArgs e)
        {
            DownButton.Image = VScrollBarIamge.DownButton.Hover;
        }

        private void DownButton_MouseDown(object sender, MouseEventArgs e)
        {
            DownButton.Image = VScrollBarIamge.DownButton.Click;
        }

        private void DownButton_MouseLeave(object sender, EventArgs e)
        {
            DownButton.Image = VScrollBarIamge.DownButton.Normal; 
        }

        private void DownButton_MouseEnter(object sender, EventArgs e)
        {
            DownButton.Image = VScrollBarIamge.DownButton.Hover; 
        }

        private void UpButton_MouseUp(object sender, MouseEventArgs e)
        {
            UpButton.Image = VScrollBarIamge.UpButton.Hover; 
        }

        private void UpButton_MouseDown(object sender, MouseEventArgs e)
        {
            UpButton.Image = VScrollBarIamge.UpButton.Click;
        }

        private void UpButton_MouseLeave(object sender, EventArgs e)
        {
            UpButton.Image = VScrollBarIamge.UpButton.Normal;
        }

        private void UpButton_MouseEnter(object sender, EventArgs e)
        {
            UpButton.Image = VScrollBarIamge.UpButton.Hover;
        }

        /// <summary>
        ///  当滚动条的上方按钮被单击的时候，滚动条上滚动一格...
        /// </summary>
        public void UpButton_MouseClick(object sender, MouseEventArgs e)
        {
            SetBarValue(BarValue - SmallChange);
            OnValueChanged();   
        }

        /// <summary>
        /// 当滚动条的下方按钮被单击的时候，滚动条下滚动一格...
        /// </summary>
        public void DownButton_MouseClick(object sender, MouseEventArgs e)
        {
            SetBarValue(BarValue + SmallChange);
            OnValueChanged();   
        }


        /// <summary>
        /// 此组变量用于存储BarButton的鼠标按下位置和存储BarButton的原位置
        /// </summary> 
        bool isMouseDown; //此变量用于判断BarButton的Mouse是否被按下
        Point mouseDownLocation; //此变量用于存储鼠标按下时的位置
        Point mouseDownBarLocation; //此变量用于存储BarButton按下时的原位置



        private void BarButton_MouseDown(object sender, MouseEventArgs e)
        {
            BarButton.Image = VScrollBarIamge.BarButton.Click;

            if (e.Button == MouseButtons.Left)
            {
                mouseDownLocation = Control.MousePosition;
                mouseDownBarLocation = BarButton.Location;
                isMouseDown = true;
            }
        }

        private void BarButton_MouseUp(object sender, MouseEventArgs e)
        {
            BarButton.Image = VScrollBarIamge.BarButton.Hover;

            if (e.Button == MouseButtons.Left)
            {
                //当鼠标左键被释放的时候,设置bool变量为false,这是一个核对条件
                isMouseDown = false;
            }
        }

        /// <summary>
        /// 滚动条随着鼠标拖动滚动...
        /// </summary>
        private void BarButton_MouseMove(object sender, MouseEventArgs e)
        {
            //此处就要用到那一组变量了
            //按下鼠标的一瞬间我记录了一下滚动条和鼠标的位置,同时设置了个bool值判断鼠标是否按下
            if (isMouseDown)
            {
                Point nowPoint = Control.MousePosition;
                nowPoint.Offset(new Point(-mouseDownLocation.X, -mouseDownLocation.Y));
                int newBarButtonLocationY = mouseDownBarLocation.Y + nowPoint.Y - UpButton.Height; ;
                newBarButtonLocationY = newBarButtonLocationY + BarLocationYStarted;
                newBarButtonLocationY = newBarButtonLocationY > BarLocationYStarted ? newBarButtonLocationY : BarLocationYStarted;
                newBarButtonLocationY = newBarButtonLocationY < BarLocationYStarted + BarLocationYLength ? newBarButtonLocationY : BarLocationYStarted + BarLocationYLength;
                int rightBarValue = Convert.ToInt32((newBarButtonLocationY - BarLocationYStarted) / PercentageBarLocationY);
                rightBarValue = rightBarValue > 1 ? rightBarValue : 1;

                BarValue = rightBarValue;
                Point point = new Point(0, newBarButtonLocationY);
                BarButton.Location = point;

                OnValueChanged();
            }
        }

        /// <summary>
        /// 当滚动条的值改变的时候的事件
        /// </summary>
        public event ValueChanged OnValueChanged;
    }
}
