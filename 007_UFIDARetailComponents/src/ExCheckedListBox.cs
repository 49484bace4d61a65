/*
 * A caption label plus a text box that opens a CheckedListBox drop-down for picking several items.
 * InitControl must run first, since it creates the list and fills a two-column Key/Value table
 * whose row i always matches list item i, from either an XML ValueList or a SQL query.
 * ControlValue holds the checked keys joined by Separator; its setter strips LeftMark/RightMark,
 * rechecks matching items and refreshes the text box, while its getter adds the marks back.
 * Clicking the box or pressing Enter shows the list on the parent form; Enter or leaving the list
 * checks the length, hides it, stores the keys and shows the checked item texts joined by commas.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.Data;

using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 复选参考控件
	/// </summary>
	public class ExCheckedListBox : UserControl, IValueControl, IResizableControl, IQueryControl
	{
		#region Fields
		
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label lblCaption;
        private System.Windows.Forms.ToolTip toolTipMain;

		/// <summary>
		/// Passed to ControlResizer.Resize to let the label width follow the caption length.
		/// </summary>
		private bool _bAutoCaptionWidth = false;
		private System.Windows.Forms.TextBox textBox;
		/// <summary>
		/// Rows are added in the same order as checkedListBox items, so a list index doubles as a
		/// row index in every lookup below.
		/// </summary>
		private System.Data.DataTable dataSource;
		/// <summary>
		/// Not created by the designer code: InitCheckedListBox builds it and ShowCheckedListBox
		/// places it on the parent form rather than inside this control.
		/// </summary>
		private System.Windows.Forms.CheckedListBox checkedListBox;

        private bool _allowTabKey = true;
        private string sIsClear = "1";
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.toolTipMain = new System.Windows.Forms.ToolTip(this.components);
            this.textBox = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(3, 2);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(83, 20);
            this.lblCaption.TabIndex = 2;
            this.lblCaption.Text = "复选下拉框:";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // textBox
            // 
            this.textBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.textBox.Location = new System.Drawing.Point(93, 4);
            this.textBox.Name = "textBox";
            this.textBox.Size = new System.Drawing.Size(100, 21);
            this.textBox.TabIndex = 3;
            this.textBox.Click += new System.EventHandler(this.textBox_Click);
            this.textBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textBox_KeyDown);
            // 
            // ExCheckedListBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.textBox);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExCheckedListBox";
            this.Size = new System.Drawing.Size(216, 110);
            this.Resize += new System.EventHandler(this.ExCheckedListBox_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion
		#endregion

		/// <summary>
		/// ApplyUIText replaces the designer caption with the localized resource string.
		/// </summary>
		public ExCheckedListBox()
		{
			InitializeComponent();
			this.ApplyUIText();
			CustomApplyUIText();
            // Turning AutoSize off lets the resize logic set the box height instead of the font.
            this.textBox.AutoSize = false;
		}

		#region Properties
		/// <summary>
		/// 控件的标题
		/// </summary>
		public string Caption
		{
			get
			{
				return this.lblCaption.Text;
			}
			set
			{
				this.lblCaption.Text = value;
				// A new caption changes the space the label needs, so label and text box widths
				// are recomputed and the drop-down is repositioned.
				this.ResizeSelf();

				// The caption becomes the tooltip only if none is set yet, so a tooltip set
				// earlier through ToolTips or an earlier caption is kept.
				if(this.toolTipMain.GetToolTip(this) == "")
				{
					this.toolTipMain.SetToolTip(this, value);
				}
			}
		}

        [Category("Appearance")]
        [Description("设置或者获取本参照的是否允许在选择完成后自动添加Tab键的操作")]
        [DefaultValue(true)]
        [Bindable(false)]
        public bool AllowTabKey
        {
            get { return this._allowTabKey; }
            set { this._allowTabKey = value; }
        }
        public string Isclear
        {
            get { return this.sIsClear; }
            set 
            {
                this.sIsClear = value; 
            }
        }


        private int _iMaxLen = int.MaxValue;

        public string TextMaxLen
        {
            get
            {
                return this.textBox.MaxLength.ToString();
            }
            set
            {
                // Unparsable, zero, negative or too-large input falls back to _iMaxLen; for
                // example "abc" gives 0 and so int.MaxValue, while "20" sets MaxLength to 20.
                int iMaxLen;
                try
                {
                    iMaxLen = Convert.ToInt32(value);
                }
                catch
                {
                    iMaxLen = 0;
                }
                //验证输入的最大长度是否有效
                if (iMaxLen <= 0 || iMaxLen > _iMaxLen)
                {
                    this.textBox.MaxLength = _iMaxLen;
                    return;
                }
                this.textBox.MaxLength = iMaxLen;//可输入的最大底字符数量
            }
        }

        private string m_sMustInput = "";
        public string Mustinput
        {
            get
            {
                return this.m_sMustInput;
            }
            set
            {
                this.m_sMustInput = value;
            }
        }

		/// <summary>
		/// 控件是否可变大小以适应Caption的长度
		/// </summary>
		public bool AutoCaptionWidth
		{
			get
			{
				return this._bAutoCaptionWidth;
			}
			set
			{
				this._bAutoCaptionWidth = value;
			}
		}


		/// <summary>
		/// Setting ControlValue to empty unchecks every item but returns before SetText, so the
		/// text box has to be emptied separately.
		/// </summary>
		public void Clear()
		{
            this.ControlValue = string.Empty;
            this.textBox.Text = string.Empty;
		}

        /// <summary>
        /// Text and MyText both read and write the inner text box, i.e. the comma-joined display
        /// texts, not the keys.
        /// </summary>
        public override string Text
        {
            get
            {
                return this.textBox.Text;
            }
            set
            {
                this.textBox.Text = value;
            }

        }

        public string MyText
        {
            get
            {
                return this.textBox.Text;
            }
            set
            {
                this.textBox.Text = value;
            }

        }

        [Bindable(false)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Description("提示文本")]
        public string ToolTips
        {
            get
            {
                return this.toolTipMain.GetToolTip(this);
            }
            set
            {
                this.toolTipMain.SetToolTip(this, value);
            }
        }


        private string _leftMark = string.Empty;
        /// <summary>
        /// 包围控件数据值的左侧字符
        /// </summary>
        public string LeftMark
        {
            get { return this._leftMark; }
            set { this._leftMark = value; }
        }

        private string _rightMark = string.Empty;
        /// <summary>
        /// 包围控件数据值的右侧字符
        /// </summary>
        public string RightMark
        {
            get { return this._rightMark; }
            set { this._rightMark = value; }
        }

        private string _controlValue;

        [Description("文本内容"),
		Bindable(false),
		DefaultValue(""),
		Category("Appearance")]
        public string ControlValue
        {
            // Marks are added only around a non-empty value, so an empty selection reads as ""
            // rather than just the two marks; with marks "'" a stored "A,B" reads as "'A,B'".
            get
            {
                string selectedValues = string.Empty;
                if (this._controlValue != string.Empty && this._controlValue != null)
                {
                    selectedValues = this.LeftMark + this._controlValue + this.RightMark;
                }
                return selectedValues;
            }
            set
            {
                // At most one leading LeftMark and one trailing RightMark are removed, so "'A,B'"
                // is stored as "A,B", the same form SetSelectedValue stores.
                this._controlValue = value;
                if (this.LeftMark != string.Empty && this._controlValue.StartsWith(this.LeftMark))
                {
                    this._controlValue = this._controlValue.Substring(this.LeftMark.Length);
                }
                if (this.RightMark != string.Empty && this._controlValue.EndsWith(this.RightMark))
                {
                    this._controlValue = this._controlValue.Substring(0, this._controlValue.Length - this.RightMark.Length);
                }
                // Keeps the checks and the displayed text in step with the newly assigned keys.
                this.BindCheckedListBoxValues();
            }
        }

        #endregion

		/// <summary>
		/// 根据提示的文本长度和控件的大小重新设置提示文本的长度和控件的可用长度
		/// </summary>
		private void ResizeSelf()
		{
			ControlResizer.Resize(this, this.lblCaption, this.textBox, AutoCaptionWidth);
            // The drop-down lives on the form, not in this control, so it must be moved whenever
            // the text box moves or changes width.
            this.SetCheckedListBoxProperty();//调整checkedListBox属性
			
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);

			// EnableControl returns bool.ToString(), so "True" means the text box is enabled.
			if(this.EnableControl == "True")
				this.lblCaption.ForeColor = Color.DarkBlue;
			else
				this.lblCaption.ForeColor = Color.Black;
            //绘制下划线
			e.Graphics.DrawLine(new Pen(SystemColors.ControlDark), 0, this.Height - 1, this.lblCaption.Width, this.Height - 1);	
		}

		/// <summary>
		/// Must be called before ControlValue, Clear or showing the list, since those all use the
		/// list and table built here.
		/// </summary>
		public void InitControl(XmlElement configNode)
		{
            this.InitCheckedListBox(configNode);
		}

        /// <summary>
        /// 初始化复选框控件
        /// </summary>
        private void InitCheckedListBox(XmlElement configNode)
        {
            this.checkedListBox = new System.Windows.Forms.CheckedListBox();
            // Hidden until ShowCheckedListBox; CheckOnClick makes a single click toggle an item.
            this.checkedListBox.Visible = false;
            this.checkedListBox.CheckOnClick = true;
            this.checkedListBox.Leave += new EventHandler(checkedListBox_Leave);
            this.checkedListBox.KeyDown += new KeyEventHandler(checkedListBox_KeyDown);
            // Any DataSourceType other than "SQL" loads from the ValueList child node.
            string dataSourceType = configNode.Attributes["DataSourceType"].Value;
            if (dataSourceType == "SQL")
            {
                this.LoadDataFromSQL(configNode);
            }
            else
            {
                this.LoadDataFromValueList(configNode);
            }
            if ((configNode.Attributes["LeftMark"] != null))
            {
                this.LeftMark = configNode.Attributes["LeftMark"].Value;
            }
            if ((configNode.Attributes["RightMark"] != null))
            {
                this.RightMark = configNode.Attributes["RightMark"].Value;
            }
            if ((configNode.Attributes["Separator"] != null))
            {
                this.Separator = configNode.Attributes["Separator"].Value;
            }
            // A true ReadOnly keeps ShowCheckedListBox from opening the list.
            if ((configNode.Attributes["ReadOnly"] != null))
            {
                this.ReadOnly = Convert.ToBoolean(configNode.Attributes["ReadOnly"].Value);
            }
            if ((configNode.Attributes["TextMaxLen"] != null))
            {
                this.TextMaxLen = configNode.Attributes["TextMaxLen"].Value;
            }
            if ((configNode.Attributes["MaxValueLength"] != null))
            {
                this.MaxValueLength = Convert.ToInt32(configNode.Attributes["MaxValueLength"].Value);
            }
        }

			
		public string EnableControl
		{
			get
			{
				return textBox.Enabled.ToString();
			}
			set
			{
				try{
					// Values the helper cannot parse disable the text box; TabStop then follows
					// the enabled state either way.
					bool isEnabled = Tools.GetBoolColumnValue(value);
					textBox.Enabled = isEnabled;
				}
				catch
				{
					textBox.Enabled = false;
				}
                this.TabStop = this.textBox.Enabled;
			}

		}

	
		public bool ReadOnly
		{
			get
			{
                return this.textBox.ReadOnly;
			}
			set
			{
                this.textBox.ReadOnly = value;
			}
		}


        private string _separator = ",";
        /// <summary>
        /// 分割符
        /// </summary>
        public string Separator
        {
            get { return _separator; }
            set { _separator = value; }
        }

        /// <summary>
        /// 从XML配置文件中直接装载数据
        /// </summary>
        /// <param name="node">XML节点</param>
        private void LoadDataFromValueList(XmlNode node)
        {
            // Each Item's Value attribute serves as both key and display text.
            XmlNode valueListNode = node.SelectSingleNode("ValueList");
            if (valueListNode == null) { return; }
            this.dataSource = this.CreateEmptySourceTable();
            //从ValueList节点读取列表数据
            XmlNodeList itemNodes = valueListNode.SelectNodes("Item");
            // An empty ValueList disables the text box so the list cannot be opened.
            if (itemNodes.Count == 0)
            {
                this.SetDisabled();
                return;
            }

            foreach (XmlNode itemNode in itemNodes)
            {
                string value = itemNode.Attributes["Value"].Value;
                this.dataSource.Rows.Add(new object[] { value, value });
                this.checkedListBox.Items.Add(value);
            }
        }

        /// <summary>
        /// 从Sql语句中加载数据
        /// </summary>
        /// <param name="node">XML节点</param>
        private void LoadDataFromSQL(XmlNode node)
        {
            // The three attributes are read before the try block, so a missing one is not caught
            // by the handler below.
            string sqlText = node.Attributes["CommandText"].Value;
            string keyColumnName = node.Attributes["KeyColumnName"].Value;
            string valueColumnName = node.Attributes["ValueColumnName"].Value;
            this.dataSource = this.CreateEmptySourceTable();
            try
            {
                //从数据库中取数据
                string strConnection = SysPara.ConnectionString;
                DataTable dtTemp = SqlAccess.ExecuteDataTable(strConnection, sqlText);
                if (dtTemp.Rows.Count == 0)
                {
                    this.SetDisabled();
                    return;
                }
                foreach (DataRow drTemp in dtTemp.Rows)
                {
                    // The key column feeds ControlValue and the value column feeds the visible
                    // item text; a DBNull value shows as an empty item.
                    string key = drTemp[keyColumnName].ToString();
                    string value = string.Empty;
                    if (drTemp[valueColumnName] != System.DBNull.Value)
                    {
                        value = drTemp[valueColumnName] as string;
                    }
                    this.dataSource.Rows.Add(new object[] { key, value });
                    //只从DataTable中取Value值放入checkedListBox中
                    this.checkedListBox.Items.Add(value);
                }
            }
            catch (Exception e)
            {
                // Any query or read failure is logged, shown as a warning and leaves the control
                // disabled.
                Logger.WriteLine(e.Message);
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0173);
                this.SetDisabled();
            }
        }

        /// <summary>
        /// 根据配置表创建空表
        /// </summary>
        private DataTable CreateEmptySourceTable()
        {
            DataTable dataSource = new DataTable();
            dataSource.Columns.Add("Key", typeof(string));
            dataSource.Columns.Add("Value", typeof(string));
            return dataSource;
        }

        /// <summary>
        /// 控件置为不可用状态
        /// </summary>
        private void SetDisabled()
        {
            this.textBox.Enabled = false;
        }

        #region 控件事件

        /// <summary>
        /// Set only while CloseCheckedListBox runs, so a Leave raised while the list is being
        /// hidden does not validate and store a second time.
        /// </summary>
        private bool isCheckedListBoxClosing;


        /// <summary>
        /// Leaving the list closes it first; if the length check fails, CheckInput refocuses the
        /// list and the previous value stays stored.
        /// </summary>
        private void checkedListBox_Leave(object sender, EventArgs e)
        {
            if (!this.isCheckedListBoxClosing)
            {
                this.CloseCheckedListBox();
                bool isSuccess = this.CheckInput();
                if (!isSuccess)
                {
                    return;
                }
                this.SetSelectedValue();	
            }		
        }

        private void checkedListBox_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter validates before closing, so a too-long selection leaves the list open with
            // focus for correction.
            if (e.KeyCode == Keys.Return)
            {
                bool isSuccess = this.CheckInput();
                if (!isSuccess)
                {
                    return;
                }
                this.CloseCheckedListBox();
                this.SetSelectedValue();
                //添加KeyDown事件,如果AllowTabKey为True,按 回车键触发Tab键
                if (this.AllowTabKey)
                {
                    // Moves focus to the next control after a confirmed selection.
                    SendKeys.Send("{TAB}");
                }
            }
            // Escape hides the list without storing; the checks changed meanwhile are reset from
            // the stored value the next time the list opens.
            if (e.KeyCode == Keys.Escape)
            {
                this.CloseCheckedListBox();
            }
        }

        /// <summary>
        /// 检验控件中的值是否符合长度要求
        /// </summary>
        public int MaxValueLength
        {
            get { return _maxValueLength; }
            set { _maxValueLength = value; }
        }
        private int _maxValueLength = System.Int32.MaxValue;

        /// <summary>
        /// The limit counts the marks too: keys "01" and "02" with "," and marks "'" give 5 + 1 + 1
        /// = 7, which fails a MaxValueLength of 6.
        /// </summary>
        private bool CheckInput()
        {
            string selectedValues = this.GetControlValueFromCheckedListBox();
            //检验长度是否有效
            if (selectedValues.Length + this.LeftMark.Length + this.RightMark.Length > this.MaxValueLength)
            {
                string message = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0174, this.MaxValueLength.ToString());
                RetailMessageBox.ShowWarning(message);
                this.checkedListBox.Focus();
                return false;
            }
            return true;
        }

        private void CloseCheckedListBox()
        {
            this.isCheckedListBoxClosing = true;
            this.checkedListBox.Visible = false;
            // Moves the hidden list to the back of the parent's z-order.
            this.checkedListBox.Parent.Controls.SetChildIndex(this.checkedListBox, this.checkedListBox.Parent.Controls.Count - 1);
            this.isCheckedListBoxClosing = false;
        }

        private void SetSelectedValue()
        {
            string selectedValues = this.GetControlValueFromCheckedListBox();
            //赋值到自定义属性中,供其他代码读取(注意:不包括左右边界符号)
            this._controlValue = selectedValues;
            this.SetText();
            ControlHelper.SetEditFormChanged(this);
        }

        
        /// <summary>
        /// Each checked index i looks up the Key in row i; with "A" and "C" checked and separator
        /// ";" the loop builds "A;C;", and the trailing separator is cut to give "A;C".
        /// </summary>
        private string GetControlValueFromCheckedListBox()
        {
            //从checkedListBox中取出选中的值，加上边界符合,垛放入控件的ControlValue
            string selectedValues = string.Empty;
            for (int i = 0; i < this.checkedListBox.Items.Count; i++)
            {
                if (this.checkedListBox.GetItemChecked(i))
                {
                    string currentKey = this.dataSource.Rows[i]["Key"].ToString();
                    selectedValues+=currentKey+this.Separator;
                }
            }
            //去掉最后的Separator
            if (selectedValues != string.Empty)
            {
                string value = selectedValues.Substring(0, selectedValues.Length - this.Separator.Length);
                return value;
            }
            return string.Empty;
        }

        #endregion

        #region 方法
        /// <summary>
        /// 根据控件值绑定checkedListBox,使其具有相同的选中值
        /// </summary>
        private void BindCheckedListBoxValues()
        {
            // Every item is unchecked first, so keys absent from the new value end up unchecked.
            int i;
            //清除旧值
            for (i = 0; i < this.checkedListBox.Items.Count; i++)
            {
                this.checkedListBox.SetItemChecked(i, false);
            }
            // For an empty value the method returns here, before SetText, leaving the text box as
            // it was.
            if (this._controlValue == string.Empty || this._controlValue == null)
                return;
            // Splits on each separate character of Separator, so "A,C" with "," yields "A" and
            // "C".
            string[] strValues = this._controlValue.Split(this.Separator.ToCharArray());
            // A row is checked when its Key equals one of the pieces exactly; keys with no
            // matching row are ignored.
            for (i = 0; i < this.dataSource.Rows.Count; i++)
            {
                string key = this.dataSource.Rows[i]["Key"].ToString();
                foreach (string value in strValues)
                {
                    if (value == key)
                    {
                        //找到对应的Key，勾选对应为Value值
                        this.checkedListBox.SetItemChecked(i, true);
                        break;
                    }
                }
            }
            this.SetText();
        }

        /// <summary>
        /// 把选中的文本赋值给textBox
        /// </summary>
        private void SetText()
        {
            //读取出选中的值，返回
            string selectedStrings = string.Empty;
            // Display texts are always joined with a comma, whatever Separator is, and the last
            // comma is dropped by removing one character.
            for (int i = 0; i < this.checkedListBox.Items.Count; i++)
            {
                if (this.checkedListBox.GetItemChecked(i))
                {
                    string item = this.checkedListBox.Items[i].ToString();
                    selectedStrings = selectedStrings + item + ",";						
                }
            }
            if (selectedStrings != string.Empty)
            {
                this.Text = selectedStrings.Substring(0, selectedStrings.Length - 1);
            }
            else
            {
                this.Text = string.Empty;
            }
        }

		private void ShowCheckedListBox()
		{
            // Read-only controls and an already open list both return without doing anything.
            if (this.ReadOnly)
            {
                return;
            }
            if (this.checkedListBox.Visible)
            {
                return;
            }
            //关键:把控件加入主窗体中，避免用户切换其他窗体上的控件时误删脱离的checkedListBox
            if (!this.ParentForm.Controls.Contains(this.checkedListBox))
            {
                this.ParentForm.Controls.Add(this.checkedListBox);
                this.checkedListBox.SelectedIndexChanged += new EventHandler(this.checkedListBox_SelectedIndexChanged);
            }
            // Clears the highlighted row only; checked states are set by the rebind below.
            this.checkedListBox.ClearSelected();
            this.SetCheckedListBoxProperty();
            this.checkedListBox.Visible = true;
            this.checkedListBox.Focus();
            //把下拉列表放置在最前面
            this.checkedListBox.BringToFront();
            // Rebinding from the stored value discards checks changed and then abandoned with
            // Escape.
            this.BindCheckedListBoxValues();
        }

        /// <summary>
        /// 选中项改变时显示提示
        /// </summary>
        private void checkedListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.checkedListBox.SelectedIndex >= 0)
            {
                this.ShowCheckedListBoxToolTip(this.checkedListBox.SelectedIndex);
            }
        }

        private void ShowCheckedListBoxToolTip(int selectedIndex)
        {
            // The tooltip shows the Value column of the row at the same index, i.e. the full
            // display text.
            string toolTipText = this.dataSource.Rows[selectedIndex]["Value"].ToString();
            this.toolTipMain.SetToolTip(this.checkedListBox, toolTipText);
        }

        /// <summary>
        /// 设置复选框控件的位置
        /// </summary>
        private void SetCheckedListBoxProperty()
        {
            // Without a parent form, e.g. during resizing before the control is placed, there is
            // nowhere to position the list.
            if (this.ParentForm == null)
            {
                return;
            }
            //取得其在窗体中所应该处于的位置
            Point pointInScreenCoordinates = this.PointToScreen(new Point(this.textBox.Left, this.textBox.Bottom));
            //转换到对应的窗体位置
             this.checkedListBox.Location = this.ParentForm.PointToClient(pointInScreenCoordinates);
             this.checkedListBox.Width = this.textBox.Width;
        }




        #endregion

        #region 事件

        private void ExCheckedListBox_Resize(object sender, EventArgs e)
        {
            this.ResizeSelf();
        }

        private void textBox_Click(object sender, EventArgs e)
        {
            this.ShowCheckedListBox();
        }

        private void textBox_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter opens the list.
            if (e.KeyCode == Keys.Return)
            {
                this.ShowCheckedListBox();
            }
            // Every key except Tab is marked handled, so Tab can still move focus.
            if (e.KeyCode != Keys.Tab)
            {
                e.Handled = true;
            }
        }

        #endregion


        #region IQueryControl 成员
        public int ColSpan
        {
            set
            {
                this.conSpan = value;
            }
            get
            {
                return this.conSpan;
            }
        }
        /// <summary>
        /// One column is spanned by default.
        /// </summary>
        private int conSpan = 1;

        public string QueryValue
        {
            get
            {
                // Delegates to ControlValue, so query values include LeftMark and RightMark.
                return ControlValue;
            }
            set
            {
                ControlValue = value;
            }
        }
        #endregion

        #region 本地化
        void CustomApplyUIText()
        {

        }

        /// <summary>
        /// 各控件的本地化
        /// </summary>
        void ApplyUIText()
        {
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExCheckedListBox_lblCaption_Text;
        }

        #endregion
	}
}
