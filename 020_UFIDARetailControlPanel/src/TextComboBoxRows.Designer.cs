using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    public class TextComboBoxRows : BaseComboBoxRows
    {
        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private IContainer components = null;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TextComboBoxRows));
            this.LabelRows = new System.Windows.Forms.Panel();
            this.VScrollBar = new UFIDA.Retail.ControlPanel.VScrollBarUserControl();
            this.SuspendLayout();
            // 
            // LabelRows
            // 
            this.LabelRows.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.LabelRows.AutoScroll = true;
            this.LabelRows.BackColor = System.Drawing.Color.White;
            this.LabelRows.Location = new System.Drawing.Point(1, 1);
            this.LabelRows.Name = "LabelRows";
            this.LabelRows.Size = new System.Drawing.Size(350, 156);
            this.LabelRows.TabIndex = 5;
            // 
            // VScrollBar
            // 
            this.VScrollBar.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.VScrollBar.BackColor = System.Drawing.Color.White;
            this.VScrollBar.BackgroundImage = UFIDA.Retail.ControlPanel.Properties.Resources.VScrollBar_BackgroundImage;
            this.VScrollBar.Location = new System.Drawing.Point(335, 1);
            this.VScrollBar.Name = "VScrollBar";
            this.VScrollBar.Size = new System.Drawing.Size(16, 156);
            this.VScrollBar.TabIndex = 0;
            this.VScrollBar.OnValueChanged += new UFIDA.Retail.ControlPanel.ValueChanged(this.VScrollBar_OnValueChanged);
            // 
            // TextComboBoxRows
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.VScrollBar);
            this.Controls.Add(this.LabelRows);
            this.Name = "TextComboBoxRows";
            this.ResumeLayout(false);

        }

        #endregion

        /// <summary>
        /// 行项的容器
        /// </summary>
        protected Panel LabelRows;
        /// <summary>
        /// 滚动条
        /// </summary>
        private VScrollBarUserControl VScrollBar;

        private bool IsProcessCmdKeyLookFor;

        /// <summary>
        /// 下拉菜单方法
        /// </summary>
        public void SetSelectItemTextAndTag(string text, object tag)
        {
            ItemTextSelected = text;
            ItemTagSelected = tag;
        }
        public string GetSelectItemText()
        {
            return ItemTextSelected;
        }
        public object GetSelectItemTag()
        {
            return ItemTagSelected;
        }
        /// <summary>
        /// 文本框中的数据
        /// </summary>
        protected List<string> RowTexts;

        private int LabelWidth;
        
        private LanguageType language;
        /// <summary>
        /// 语种
        /// </summary>
        public LanguageType Language
        {
            get { return language; }
            set { language = value; }
        }
        /// <summary>
        /// 滚动条的宽度...
        /// </summary>
        private int VScrollBarWidth
        {
            get { return 16; }
        }
        /// <summary>
        /// 如果你改变了滚动条的值...相应的滚动数目也应该改变...
        /// </summary>
        private void VScrollBar_OnValueChanged() 
        {
            this.LabelRows.AutoScrollPosition = new Point(0, (this.VScrollBar.BarValue - 1) * ComboBoxItemData.RowLabelHeight);
        }

        public TextComboBoxRows()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 加载数据，完成UI的创建...
        /// </summary>
        /// <param name="typeState"></param>
        /// <param name="list"></param>
        public override void LoadComboBoxRows(RowTypeState typeState,List<object> list, LanguageType language)
        {
            base.Language = language;

            this.RowTexts = new List<string>();

            //算出当前要显示的数据的大小,更改UI
            int width = EveryRowData.StandardRowSize.Width;
            int height = list.Count > RowCountPerPage ? ComboBoxItemData.RowLabelHeight * RowCountPerPage + 2 * RimThickness : ComboBoxItemData.RowLabelHeight * list.Count + 2 * RimThickness;

            this.Size = new Size(width, height);

            this.LabelRows.Size = new Size(width - 2 * RimThickness, height - 2 * RimThickness);
            this.LabelRows.Location = new Point(RimThickness, RimThickness);

            this.LabelWidth = list.Count > RowCountPerPage ? EveryRowData.StandardRowSize.Width - this.VScrollBarWidth - 2 * RimThickness : EveryRowData.StandardRowSize.Width - 2 * RimThickness;

            if (list.Count > RowCountPerPage)
            {
                this.VScrollBar.LoadVScrollBar(list.Count, 1, 1);
            }
            else
            {
                this.Controls.Remove(VScrollBar);
            }


            //为下拉菜单创建实体背景...
            this.BackgroundImage = ImageCreated.CreateWithRectangleRim(this.Width, this.Height, ComboBoxRowsData.BackgroundColor, RimThickness, ComboBoxRowsData.RimColor);
            //加载所有项
            LoadItems(list);
        }



        /// <summary>
        /// 鼠标滚轮的单击事件处理方法..
        /// </summary>
        public override void MouseMouseWheel(MouseEventArgs e)
        {
            if (e.Delta.Equals(120))
            {
                //我用了VScrollBar的UpButton的MouseClick事件...
                //这几个单击事件并没有传递参数,表示我知道在这里已经不需要传递事件参数了
                //因为此事件已经定义过了...
                this.VScrollBar.UpButton_MouseClick(null, null);
            }
            else
            {
                //这个和上个事件一样.表示滚动鼠标滚轮获取滚轮上的滚动方向来定义下拉菜单的滚动...
                this.VScrollBar.DownButton_MouseClick(null, null);
            }
        }

        /// <summary>
        /// 为下拉菜单添加项...
        /// 并且按照当前文本框中的数据给Label项赋值...
        /// </summary>
        /// <param name="list">要显示的数据集合</param>
        protected virtual void LoadItems(List<object> list)
        {
            if (string.IsNullOrEmpty(this.GetSelectItemText()))
            {
                object listFirst = list.Count > 0 ? list[0] : string.Empty;
                SetSelectItemTextAndTag(listFirst.ToString(), listFirst.ToString());
            }
            //加载UI
            for (int identification = 1; identification <= list.Count; identification++)
            {
                AddRowItem(list[identification - 1], identification);
                this.RowTexts.Add(list[identification - 1].ToString());
            }
            #region 当你打开下拉菜单的时候，初始化UI样式和当前数据
                //初始化UI样式
            if (list.Count > 0)
            {
                string controlName = RowItemName + "1";
                //设置当前控件信息
                SetCurrentIdentification(controlName);
                //设置当前控件绘
                SetRowItemStyle(controlName);
            }
            #endregion
        
        }

        /// <summary>
        /// 创建Label项，并加到数据的Label集合中...
        /// </summary>
        /// <param name="message"></param>
        /// <param name="identification"></param>
        protected override void AddRowItem(object message, int identification)
        {
            Label label = new Label();
            label.BackColor = Color.White;
            label.Font = new Font(LanguageTypeExtend.GetFont(this.Language), 9f);
            label.ForeColor = EveryRowData.RowColor.TextColor;
            label.Name = RowItemName + identification.ToString();
            label.Size = new Size(LabelWidth, ComboBoxItemData.RowLabelHeight);
            label.Location = new Point(0, ComboBoxItemData.RowLabelHeight * (identification - 1));
            AddLabelTextAndTag(message, label);

            label.TextAlign = ContentAlignment.MiddleLeft;
            label.MouseClick += new MouseEventHandler(control_MouseClick);
            label.MouseMove += new MouseEventHandler(control_MouseMove);
            label.MouseEnter += new System.EventHandler(control_MouseEnter);

            LabelRows.Controls.Add(label);

        }


        void control_MouseEnter(object sender, System.EventArgs e)
        {
            Label label = sender as Label;
            if (IsFromProcessCmdKey.Equals(false))
            {
                //设置当前控件信息
                SetCurrentIdentification(label.Name);
                //设置当前控件样式
                SetRowItemStyle(label.Name);
                //设置文本框中的值..
                this.SetRowSelectedContext(label);
            }
        }

        void control_MouseMove(object sender, MouseEventArgs e)
        {
            IsFromProcessCmdKey = false;//满足条件只能是在鼠标滚动的时候才可以
        }
        /// <summary>
        /// 你当前文本框选定的项
        /// </summary>
        void control_MouseClick(object sender, MouseEventArgs e)
        {
            Label label = sender as Label;

            this.SetRowSelectedContext(label);           
            this.DropUp_MouseClick(null, null);
        }

        protected virtual void AddLabelTextAndTag(object message, Label label)
        {
            string spaces = base.Language == LanguageType.English ? ArialSpaces : SongSpaces;
            string temp = spaces + message.ToString();
            label.Text = StringExtendStaticSupport.CutMyself(temp, label.Font, label.Width);
            label.Tag = message.ToString();
        }
        /// <summary>
        /// 根据文本改变了Label的选中状态....
        /// 
        /// 此处也要注意:已知情况是:滚动条出现的时候.,调用的频率和滚动条不出现的时候的频率是不同的...
        /// </summary>
        public override void RowItemSelected_TextChanged(string text)
        {
            if (this.VScrollBar.BarValue > 0)
            {
                int identifaction = GetIdentifactionBeLookFor(text, this.RowTexts);
                Control control = this.LabelRows.Controls.Find(RowItemName + identifaction.ToString(), false)[0];
                //设置当前控件信息
                SetCurrentIdentification(control.Name);
                //设置当前控件绘
                SetRowItemStyle(control.Name);
                //设置文本框中的值..
                SetRowSelectedContext(control as Label);

                //让滚动条对应
                this.VScrollBar.SetBarValue(CurrentIdentification);
            }
        }
        /// <summary>
        /// 获取最近的匹配索引
        /// </summary>
        /// <param name="textBeLookFor"></param>
        /// <param name="rowTexts"></param>
        /// <returns></returns>
        public int GetIdentifactionBeLookFor(string textBeLookFor, List<string> rowTexts)
        {
            if (string.IsNullOrEmpty(textBeLookFor))
            {
                return 1;
            }
            for (int i = 1; i <= rowTexts.Count; i++)
            {
                if (rowTexts[i - 1].ToLower().StartsWith(textBeLookFor.ToLower()))
                {
                    return i;
                }
            }
            return 1;
        }
        /// <summary>
        /// 处理命令键时记录下来，使鼠标移入项时不改变当前选中项...
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            IsFromProcessCmdKey = true;
            return base.ProcessCmdKey(ref msg, keyData);
        }
        /// <summary>
        /// 将当前选中的Label项上移或下移一项
        /// </summary>
        public override void CurrentItemUpOrDown(bool isUp)
        {
            //要选中的Label项的标识...
            int index = 0;

            if (RowTexts.Count > RowCountPerPage)
            {
                index = isUp ? this.VScrollBar.BarValue - this.VScrollBar.SmallChange : this.VScrollBar.BarValue + this.VScrollBar.SmallChange;
                if (!this.VScrollBar.BarValueIsEffective(index))
                {
                    return;
                }
                this.VScrollBar.SetBarValue(index);
            }
            else
            {
                // 控制上下键...
                if (isUp)
                {
                    int tempValue = CurrentIdentification;
                    if (tempValue.Equals(1))
                    {
                        return;
                    }
                }
                if (!isUp)
                {
                    if (CurrentIdentification.Equals(RowTexts.Count))
                    {
                        return;
                    }
                }
                index = isUp ? CurrentIdentification - 1 : CurrentIdentification + 1;
            }


            Control control = this.LabelRows.Controls.Find(RowItemName + index.ToString(), false)[0];
            //设置当前控件信息
            SetCurrentIdentification(control.Name);
            //设置当前控件绘
            SetRowItemStyle(control.Name);
            //设置文本框中的值..
            SetRowSelectedContext(control as Label);
        }
        /// <summary>
        /// 当你点了回车键，当前文本框就会获取当前项的文本...
        /// </summary>
        public override void CurrentItemEnter()
        {
            Control control = this.LabelRows.Controls.Find(RowItemName + CurrentIdentification.ToString(), false)[0];
            //设置文本框中的值..
            SetRowSelectedContext(control as Label);
            this.DropUp_MouseClick(null, null);
        }

        /// <summary>
        /// 当你的鼠标所在的Label项改变的时候,另外一个Label项应该恢复原状态
        /// </summary>
        /// <param name="currentControlName"></param>
        protected override void SetRowItemStyle(string currentControlName)
        {
            //遍历该容器中的所有控件
            foreach (Control control in LabelRows.Controls)
            {
                Label label = control as Label;
                //当为空时这个循环结束
                if (null == label)
                {
                    break;
                }
                //当你的鼠标不指定当前项,只要这个项的Image不为空,更改它的Image为空 
                if (null != label.Image)
                {
                    label.Image = null;
                }
            }
            //当你选中的时候你给当前项更改一下图片,这个更改可能是更改字体的样子或者什么样子的图片...
            Control[] control1 = LabelRows.Controls.Find(currentControlName, false);
            if (0 == control1.Length)
            {
                return;
            }
            Label label1 = (Label)control1[0];
            label1.Image = ComboBoxItemData.ComboBoxItem_Hight;
        }
        /// <summary>
        /// 根据控件的名字拿到它的标识
        /// </summary>
        /// <param name="currentControlName"></param>
        protected override void SetCurrentIdentification(string currentControlName)
        {
            string indentifactionText = currentControlName.Replace(RowItemName, string.Empty);
            CurrentIdentification = Convert.ToInt32(indentifactionText);
        }


        /// <summary>
        /// 文本框选择数据...
        /// </summary>
        private void SetRowSelectedContext(Label label)
        {
            string spaces = base.Language == LanguageType.English ? ArialSpaces : SongSpaces;
            string text = label.Text.Remove(0, spaces.Length);
            object tag = label.Tag;

            SetSelectItemTextAndTag(text, tag);
        }
    }
}
