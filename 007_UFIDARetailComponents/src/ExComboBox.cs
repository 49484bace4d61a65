/*
 * Shows a caption label next to a combo box whose item list comes from an XML config element:
 * inline child nodes, a '#' and ',' delimited array, a list filtered by system parameters, or SQL
 * queries. Every list is a DataTable with Display and Value columns. When the control is not
 * focused, the combo box is hidden behind lblComboBox, which mirrors its text. Entering the
 * control or clicking that label swaps the combo box in, and leaving swaps it back. ControlValue,
 * SetComboBoxValue and SelectByValue translate between display text and value. KeyValue changes
 * rebuild the list from paraElement, which only an SQL-type InitControl call stores, so that call
 * must come first.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Xml;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;


namespace UFIDA.Retail.Components
{
	public class ExComboBox : System.Windows.Forms.UserControl, IValueControl, IQueryControl, IResizableControl
	{
		private System.Windows.Forms.ComboBox comboBox1;
		private System.Windows.Forms.Label lblCaption;
		private string sCaption;
		private System.Windows.Forms.ToolTip toolTip1;
        private System.ComponentModel.IContainer components;
		/// <summary>
		/// Config element saved by an SQL-type InitControl so a KeyValue change can rerun the same
		/// queries.
		/// </summary>
		private XmlElement paraElement;
		/// <summary>
		/// Makes InitControl handle the DYNAMICCAPTION and AFFIXQUERY child nodes only on its first
		/// run, so reloads don't rerun the caption query.
		/// </summary>
		private bool bInitCap = false;
		private bool expandOnFocus = false;
		/// <summary>
		/// True only while KeyValue is reloading the list, which tells InitControl to restore the
		/// previous selection instead of applying the configured default.
		/// </summary>
		private bool bChangeList = false;
        /// <summary>
        /// Stands in for the combo box while the control is unfocused; ResizeSelf keeps it exactly
        /// over the combo box.
        /// </summary>
        private Label lblComboBox;

        public event CustomEventHandler comboBoxSelectedIndexChanged;
		/// <summary>
		/// Value column of the item matched by the last SetComboBoxValue call, or "" when the text
		/// matched no item.
		/// </summary>
		private string sValue ="";
		private string sIsClear = "1";
		/// <summary>
		/// "1" makes Mustinput report a message when the combo text is empty.
		/// </summary>
		private string m_sMustinput = "";
		/// <summary>
		/// Format string from an AFFIXQUERY node; {0} receives KeyValue with single quotes doubled.
		/// </summary>
		private string sAffixSql = string.Empty;
		/// <summary>
		/// SelectedValue captured just before an SQL reload, restored afterwards when bChangeList
		/// is set.
		/// </summary>
		private object oOldValue=null;
		/// <summary>
		/// When true, Return moves focus on by sending Tab.
		/// </summary>
		public bool IsEnterGoNextControl = true;
        public event CustomEventHandler TextLeave; //用于当控件失去焦点时激活事件
        /// <summary>
        /// 选中的值改变后（报表查询条件联动）
        /// </summary>
        public event EventHandler ValueChanged;

        /// <summary>
        /// Passed to ControlResizer.Resize to decide the caption width.
        /// </summary>
        private bool _bAutoCaptionWidth;

        /**    
        ///商品信息变更时需要有关键字段的值，
        ///例如：商品属性下拉框需要商品 id 来获取和该商品相关的属性信息。
        */
        string mKeyValue = string.Empty;

        /// <summary>
        /// Display text of the empty-value row added when NoAll is 0, and the text SetComboBoxValue
        /// looks for when given "".
        /// </summary>
        string unselectedText = UFIDA_Retail_Components.RES_STR_INFO_0395;

		string strInincludedSQL = "";

		/// <summary>
		/// ApplyUIText loads the resource texts, then CustomApplyUIText blanks lblComboBox so it
		/// stays empty until a value is shown.
		/// </summary>
		public ExComboBox()
		{
			InitializeComponent();
			ApplyUIText();
			CustomApplyUIText();
			lblComboBox.Height = ApplicationConstraints.DetailSubControlHeight;
		}

		#region 属性
		public System.Windows.Forms.ComboBox ComboBox
		{
			get
			{
				return comboBox1;
			}
			set
			{
				comboBox1 = value;
			}
		}

		public string Caption
		{
			get
			{
				return sCaption;
			}
			// The tooltip is only filled when none is set yet, so an explicit ToolTips value is
			// kept; the layout is redone because the caption width may change.
			set
			{
				sCaption = value;
				this.lblCaption.Text = value;
				if(this.toolTip1.GetToolTip(this)=="")
				{
					this.toolTip1.SetToolTip(this,value);
				}
			    this.ResizeSelf();
			}
		}

		public bool ExpandOnFocus
		{
            get 
            { 
                return expandOnFocus; 
            }
            set 
            { 
                expandOnFocus = value; 
            }
		}


        [Description("关键字段的值")]
        [Category("Appearance")]
        [DefaultValue("")]
        [Bindable(false)]
	    public string KeyValue
        {
            get
            {
                return this.mKeyValue;
            }
            // Null is ignored, as is any value while Caption is exactly empty; an unchanged value
            // returns early to avoid requerying. Otherwise the list is rebuilt with bChangeList
            // set so the old selection is restored.
            set
            {
                if (value != null && this.Caption != string.Empty)
                {
                    if (this.mKeyValue == value)
                    {
                        return;
                    }

                    this.mKeyValue = value;

                    bChangeList = true;
                    this.InitControl(paraElement);
                    bChangeList = false;
                }
            }
        }
        [DefaultValue(""), Description("提示文本"), Category("Appearance"), Bindable(false)]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(this);
            }

            set
            {
                toolTip1.SetToolTip(this, value);
            }
        }

        public string UnselectedText
        {
            get
            {
                return unselectedText;
            }
            set
            {
                unselectedText = value;
            }
        }


		public string InincludedSQL
		{
			get
			{
				return strInincludedSQL;
			}
			set
			{
				strInincludedSQL = value;
			}
		}
        
        public int ListCount
		{
			get
			{
				return this.comboBox1.Items.Count;
			}
		}

		/// <summary>
		/// Write-only; text is matched case-insensitively and unknown styles fall back to
		/// DropDownList.
		/// </summary>
		public string DropDownStyle
		{
			set
			{
                this.SetComboxStyle(value);
			}
		}

		/// <summary>
		/// Splits on commas and uses each item's position as its value, so "A,B,C" yields A=0, B=1,
		/// C=2; no unselected row is added.
		/// </summary>
		public string ItemsRange
		{
			set
			{
				string sItems = value;
				DataRow row = null;				
				string[] Items = sItems.Split(',');
				try
				{
					DataTable dtItems = new DataTable("Items");
					dtItems.Columns.Add("Display", typeof(string));
					dtItems.Columns.Add("Value", typeof(string));
					for(int i = 0; i < Items.Length; i++)
					{
						row = dtItems.NewRow();
						row["Display"] = Items[i];
						row["Value"] = i;
						dtItems.Rows.Add(row);
					}
					this.comboBox1.BeginUpdate();
					this.comboBox1.DataSource = dtItems;
					this.comboBox1.DisplayMember = "Display";
					this.comboBox1.ValueMember = "Value";
				}
				catch(Exception ex)
				{
					RetailMessageBox.ShowError(ex.Message);
				}
				finally
				{
					this.comboBox1.EndUpdate();
				}
			}
		}

		/// <summary>
		/// '#' separates items and ',' separates display from value, e.g. "Cash,1#Card,2". An item
		/// without a comma throws inside the try, the error is shown, and the old list stays bound
		/// because DataSource is only assigned after the loop.
		/// </summary>
		public string ItemsRangeArray
		{
			set
			{
				string sItems = value;
				DataRow drow = null;				
				string[] Items = sItems.Split('#');
				try
				{
					DataTable dtItems = new DataTable("Items");
					dtItems.Columns.Add("Display", typeof(string));
					dtItems.Columns.Add("Value", typeof(string));
					for(int i = 0; i < Items.Length; i++)
					{
						string[] oItems = Items[i].Split(',');
						drow = dtItems.NewRow();
						drow["Display"] = oItems[0];
						drow["Value"] = oItems[1];
						dtItems.Rows.Add(drow);
					}
                    
					this.comboBox1.BeginUpdate();
					this.comboBox1.DataSource = dtItems;
					this.comboBox1.DisplayMember = "Display";
					this.comboBox1.ValueMember = "Value";
				}
				catch(Exception ex)
				{
					RetailMessageBox.ShowError(ex.Message);
				}
				finally
				{
					this.comboBox1.EndUpdate();
				}
			}
		}

		public int SelectedIndex
		{
			get
			{
				return this.comboBox1.SelectedIndex ;
			}
			set
			{
				this.comboBox1.SelectedIndex = value ;
			}
		}

		/// <summary>
		/// The getter re-resolves the current text on each read, so text typed in DropDown style is
		/// mapped to a value or to "". The setter matches against display text, not the Value
		/// column; SelectByValue selects by value.
		/// </summary>
		public string ControlValue
		{
			get
			{
				SetComboBoxValue(this.comboBox1.Text);
				return this.sValue;
			}
			set
			{
				this.sValue = value;
				this.SetComboBoxValue(this.sValue);
			}
		}

        /// <summary>
        /// Returns "" while nothing is selected and also for the unselected row, whose value is "".
        /// </summary>
        public string ControlValueName
        {
            get
            {
                if (comboBox1.SelectedValue == null)
                {
                    return "";
                }
                if (comboBox1.SelectedValue.ToString().Length <= 0)
                {
                    return "";
                }
                return this.comboBox1.Text;
            }
            set
            {
                this.sValue = value;
                this.SetComboBoxValue(this.sValue);
            }
        }
		/// <summary>
		/// Clears the selection first so the text is not tied to an item; in DropDownList style
		/// only item text can be shown.
		/// </summary>
		public string MyText
		{
			get
			{
				return this.comboBox1.Text ;		    
			}
			set
			{
				this.comboBox1.SelectedIndex = -1 ;		    
				this.comboBox1.Text = value ;		    
			}
		}

		public string Isclear
		{
			get
			{
				return this.sIsClear ;
			}
			set
			{
				this.sIsClear = value;
			}
		}
		/// <summary>
		/// Only the combo text is checked, so choosing the unselected row, whose text is not empty,
		/// passes.
		/// </summary>
		public string Mustinput
		{
			get
			{
				if(this.m_sMustinput.Equals("1"))
				{
					if (string.IsNullOrEmpty(this.comboBox1.Text))
					{
						return UFIDA_Retail_Components.RES_STR_INFO_0329 + "_" + this.Caption;
					}
					else
					{
						return "";
					}
				}
				else
				{
					return "";
				}
			}
			set
			{
				this.m_sMustinput = value;
			}
		}

		string _iMaxLen = "";
		public string TextMaxLen
		{
			get
			{
				return _iMaxLen;
			}
			// Non-numeric input becomes 0, which ComboBox.MaxLength treats as no limit; the stored
			// string is normalised, so "abc" reads back as "0".
			set
			{
				int iMaxLen = 0;
				try
				{
					iMaxLen = Convert.ToInt32(value);
				}
				catch
				{
					iMaxLen = 0;
				}
				_iMaxLen = iMaxLen.ToString();
				this.comboBox1.MaxLength = iMaxLen;
			}
		}

        public bool AutoCaptionWidth
        {
            get
            {
                return _bAutoCaptionWidth;
            }
            set
            {
                _bAutoCaptionWidth = value;
            }
        }
		#endregion

        #region 内部方法
        /// <summary>
        /// ControlResizer places the caption and combo box, then lblComboBox is laid exactly over
        /// the combo box so swapping their visibility does not shift anything.
        /// </summary>
        private void ResizeSelf()
        {
            ControlResizer.Resize(this, lblCaption, comboBox1, AutoCaptionWidth);
            lblComboBox.Top = this.comboBox1.Top;
            lblComboBox.Left = this.comboBox1.Left;
            lblComboBox.Width = this.comboBox1.Width;
            lblComboBox.Height = ApplicationConstraints.DetailSubControlHeight;
        }
        #endregion
		
		// 从SQL更新caption
		private void SetDynamicCaption(string sFrom)
		{
			// Runs sFrom against the SysConn connection and uses the "caption" column of the first
			// row, adding ":". An empty result, a blank caption or any exception disables and
			// hides the whole control.
			bool bSuccess = false;
			string sCaption = null;
			try
			{
				DataSet dsCaption = SqlAccess.ExecuteDataset(SysPara.GetSysPara("SysConn").ToString(),
					CommandType.Text,sFrom);
				if( !(dsCaption==null || dsCaption.Tables.Count<=0 || dsCaption.Tables[0].Rows.Count<=0))
				{
					sCaption = dsCaption.Tables[0].Rows[0]["caption"].ToString();
				}

				if(sCaption!=null && sCaption.Trim().Length>0)
				{
					this.Caption = sCaption+":";
					bSuccess = true;
				}
			}
			catch
			{
				bSuccess = false;
			}

			//动态获取名称失败的隐藏运算
			if(!bSuccess)
			{
				this.Enabled = false;
				this.Visible = false;
			}
		}

		// 处理控件附件信息：如附属查询sql，动态名称sql等
		private void ProcessChildParamNodes(XmlNodeList oNList)
		{
			// Child node names are compared case-insensitively; names other than the two below are
			// ignored.
			if(oNList==null || oNList.Count<=0)
			{
				return;
			}
			foreach(XmlNode xn in oNList)
			{
				switch(xn.Name.ToUpper())
				{
					case "DYNAMICCAPTION":
						this.SetDynamicCaption(Tools.GetStringAttribute((XmlElement)xn, "Value"));
						break;

					case "AFFIXQUERY":
						sAffixSql = Tools.GetStringAttribute((XmlElement)xn, "Value");
						break;
				}

			}
		}

		// 重要：Initial control from xmlConfig
		public void InitControl(System.Xml.XmlElement configNode)
		{
			DataTable dt = null;
			// Type picks the list source; an empty or unknown type is read as XML.
			string sDataSourceType = configNode.GetAttribute("Type");
			int nNoAll =Tools.GetIntAttribute(configNode, "NoAll");
			string sDefValue =  Tools.GetStringAttribute(configNode, "DefaultValue");
			string sDefProperty = Tools.GetStringAttribute(configNode, "DefaultProperty");

			// 首次获取动态caption
			string sStyle = Tools.GetStringAttribute(configNode, "Style");
			expandOnFocus = Tools.GetBoolAttribute(configNode, "ExpandOnFocus");
			SetComboxStyle(sStyle);
			if(configNode.Attributes["TextMaxLen"]!=null)
			{
				this.TextMaxLen = configNode.Attributes["TextMaxLen"].Value;
			}
			if(configNode.HasChildNodes && bInitCap==false)
			{
				ProcessChildParamNodes(configNode.ChildNodes);
				bInitCap = true;
			}
           
			switch(sDataSourceType.ToUpper())
			{
				case "XML":
					dt = InitComboxFromXML(configNode, nNoAll);
					break;

				case "ARRAY":
					dt = InitComboxFromArray(configNode, nNoAll);
					break;

				case "SYSPARAELIMINATE":
					dt = InitComboxFromSysParaEliminate(configNode, nNoAll);
					break;

				case "SQL":
					// Only the SQL path saves the element for KeyValue reloads and captures the
					// current value before rebinding.
					paraElement = configNode;
					oOldValue = this.comboBox1.SelectedValue;
					dt = InitComboxFromSql(configNode, nNoAll);
					break;

				default:
					dt = InitComboxFromXML(configNode,nNoAll);
					break;
			}

			this.comboBox1.BeginUpdate();
			try
			{
				this.comboBox1.DataSource = dt;
				this.comboBox1.DisplayMember = "Display";
				this.comboBox1.ValueMember = "Value";
			}
			catch(Exception ex)
			{
				RetailMessageBox.ShowError(ex.Message);
			}
			finally
			{
				this.comboBox1.EndUpdate();
			}

			// Only KeyValue reloads take this branch, so the default value is applied on ordinary
			// loads and never on reloads.
			if(bChangeList)
			{ // 改变列表内容时，要恢复原有选择
				if(oOldValue!=null)
				{
					this.comboBox1.SelectedValue = oOldValue;
				}
			}
			else
			{
                // DefaultProperty names a property of this control that is set by reflection,
                // after system parameter substitution in the value. For example, "ControlValue"
                // matches display text and "SelectedValue" matches the Value column. Failures are
                // swallowed.
                if (sDefValue != null && sDefValue.Length > 0 && sDefProperty != null && sDefProperty.Length > 0 )
                {
                    sDefValue = SysPara.MatchSystemParamString(sDefValue);
                    try
                    {
                        this.GetType().InvokeMember(sDefProperty, BindingFlags.SetProperty, null, this, new object[] { sDefValue });
                    }
                    catch { }
                }
			}
            // Keeps the unfocused label in step with the selection that was just bound.
            this.lblComboBox.Text = this.comboBox1.Text;
		}

        private void SetComboxStyle(string style)
        {
            // A null style would throw here; callers pass strings from config attributes.
            switch (style.ToLower())
            {
                case "dropdownlist":
                    this.comboBox1.DropDownStyle = ComboBoxStyle.DropDownList;
                    break;
                case "dropdown":
                    this.comboBox1.DropDownStyle = ComboBoxStyle.DropDown;
                    break;
                case "simple":
                    this.comboBox1.DropDownStyle = ComboBoxStyle.Simple;
                    break;
                default:
                    this.comboBox1.DropDownStyle = ComboBoxStyle.DropDownList;
                    break;
            }
        }

		// 从XML获取ComboBox下拉内容
		private DataTable InitComboxFromXML(System.Xml.XmlElement el, int nNoAll)
		{
			// Each child node gives one row: its first child's inner text is Display and its
			// second child's is Value.
			DataTable dt = new DataTable("Items");
			dt.Columns.Add(new DataColumn("Display"));
			dt.Columns.Add(new DataColumn("Value"));

			string sDisplay =null;
			string sValue = null;

			DataRow drNew = null;

			foreach(XmlNode xn in el.ChildNodes)
			{
				drNew = dt.NewRow();
				sDisplay = xn.ChildNodes[0].InnerText;

				drNew["Display"]=sDisplay;
                try
                {
                    sValue = xn.ChildNodes[1].InnerText;
                    drNew["Value"] = sValue;
                    
                    dt.Rows.Add(drNew);
                }
				catch(Exception ex)
				{
					RetailMessageBox.ShowError(ex.Message);
					// A node without a second child ends up here; the null table is then bound,
					// leaving the combo box empty.
					return null;
				}
			}

			// 导入All
			if(nNoAll == 0)
			{
				drNew = dt.NewRow();
				drNew["Display"] = this.UnselectedText;
				drNew["Value"] =  "";
				dt.Rows.InsertAt(drNew, 0);
			}
			return dt;
		}

		// 从SysPara右侧筛选左侧
		private DataTable InitComboxFromSysParaEliminate(System.Xml.XmlElement el, int nNoAll)
		{
			// Value attribute has the form "items#conditions". Items are "Display,Value" pairs
			// split by ';'. Conditions are "SysParaName,ExcludedValue" pairs split by ';'. For
			// example, "Cash,1;Card,2#AllowCard,2" drops Card when the AllowCard parameter is not
			// true, after passing "2" through Tools.GetStringColumnValue.
			DataTable dt = new DataTable("Items");
			dt.Columns.Add(new DataColumn("Display"));
			dt.Columns.Add(new DataColumn("Value"));
			
			// 从NodeParam节点，获取需要筛除的“值”
			// 过滤条件： "Discount;系统折扣#HalfConst;整单半价"
			string sExclude="";
			string [] filter = null;
			bool bExclude = false;
			string sXml = el.GetAttribute("Value");
			string[] sArrParam = sXml.Split('#');
			DataRow drNew = null;
			string[] oItemsFrom = null;
			string[] oItemsNo = sArrParam[0].Split(';');
			string[] oItemsFromxy = sArrParam[1].Split(';');

			// SysPara 从POSSSET中获取
			foreach (string str in oItemsFromxy)
			{
				string[] ostr = str.Split(',');
				if (!Tools.GetBoolColumnValue(Tools.GetStringSysPara(ostr[0])))
				{
					if (sExclude == "")
					{
						sExclude = Tools.GetStringColumnValue(ostr[1]);
					}
					else
					{
						sExclude = string.Format("{0},{1}", sExclude, Tools.GetStringColumnValue(ostr[1]));
					}
				}
			}
			
			// With nothing excluded this yields [""], so an item whose value is "" is still
			// filtered out.
			filter= sExclude.Split(',');

			for(int i = 0; i < oItemsNo.Length; i++)
			{
				bExclude = false;
				oItemsFrom = oItemsNo[i].Split(',');

				// 排除掉filter中的元素
				for(int j = 0; j < filter.Length; j++)
				{
					// Exact, case-sensitive string comparison against the item's value.
					if(filter[j] == oItemsFrom[1])
					{
						bExclude = true;
					}
				}

				if(!bExclude)
				{
					drNew = dt.NewRow();
					drNew["Display"]= oItemsFrom[0];
					drNew["Value"]= oItemsFrom[1];
					try
					{
						dt.Rows.Add(drNew);
					}
					catch(Exception ex)
					{
						RetailMessageBox.ShowError(ex.Message);
						return null;
					}
				}
			}
			if(nNoAll == 0)
			{
				drNew = dt.NewRow();
				drNew["Display"] = this.UnselectedText;
				drNew["Value"] =  "";
				dt.Rows.InsertAt(drNew, 0);
			}
			return dt;
		}

		// 从手工ITEMARRAY内容中获取ComboBox下拉内容
		// strXml格式 显示值,值#显示值,值#
		private DataTable InitComboxFromArray(System.Xml.XmlElement el, int nNoAll)
		{
			// Same "Display,Value#Display,Value" format as ItemsRangeArray; "Cash,1#Card,2" gives
			// two rows plus the unselected row when NoAll is 0.
			DataTable dt = new DataTable("Items");
			dt.Columns.Add(new DataColumn("Display"));
			dt.Columns.Add(new DataColumn("Value"));

			// 获取XML字符串
			string sXml = el.GetAttribute("Value");

			string[] arrValue = sXml.Split('#');
			DataRow drNew = null;
			for(int j = 0; j < arrValue.Length; j++)
			{
				string[] sArrItem = arrValue[j].Split(',');
				drNew= dt.NewRow();
				drNew["Display"]= sArrItem[0];
				drNew["Value"]= sArrItem[1];
				try
				{
					dt.Rows.Add(drNew);
				}
				catch(Exception ex)
				{
					 RetailMessageBox.ShowError(ex.Message);
					return null;
				}
			}

			// 导入All
			if(nNoAll == 0)
			{
				drNew = dt.NewRow();
				drNew["Display"] = this.UnselectedText;
				drNew["Value"] =  "";
				dt.Rows.InsertAt(drNew, 0);
			}
			return dt;
		}

		// 从SQL中获取ComboBox的Item值
		private DataTable InitComboxFromSql(System.Xml.XmlElement el, int nNoAll)
		{
			string sFrom = el.GetAttribute("Value");

			// Counts the unselected row, so the affix check below can tell whether the affix query
			// added anything.
			int flag = 0;
			DataSet ds = new DataSet("Items");
			DataTable dtNew = new DataTable("Items");
			//创建表
			dtNew.Columns.Add(new DataColumn("Display", typeof(string)));
			dtNew.Columns.Add(new DataColumn("Value", typeof(string)));
			if(nNoAll == 0)
			{
				DataRow dr = dtNew.NewRow();
				dr[0] = this.UnselectedText;
				dr[1] = "";
				dtNew.Rows.InsertAt(dr,0);
				flag = 1;
			}
			
			ds.Tables.Add(dtNew);

			// When an affix query and a KeyValue are both set, its rows are filled into the same
			// table after the unselected row. If it added any, they are returned and the main
			// query is skipped. For example, with flag 1 and three affix rows the count is 4,
			// which differs from 1. With zero affix rows, the main query runs.
			if(sAffixSql != string.Empty && KeyValue != string.Empty)
			{
				string sSql = string.Format(sAffixSql, KeyValue.Replace("'", "''"));
				//先加载入副键和默认的数据(为了让默认的显示在第一个)
                SqlAccess.FillDataset(Tools.GetStringSysPara("SysConn"), CommandType.Text, sSql, ds, "Items");
                if (ds.Tables["Items"].Rows.Count != flag)
				{
					return ds.Tables["Items"].Copy();
				}
			}

            SqlAccess.FillDataset(Tools.GetStringSysPara("SysConn"), CommandType.Text, sFrom, ds, "Items");

            // A copy is returned so the bound table is detached from the local DataSet.
            return ds.Tables["Items"].Copy();
        }

		// 重要：将Value对应的Text显示在ComboBox
		private void SetComboBoxValue(string val)
		{
			if(val == "")
			{ // 如果是空白 指向不限值 All
				val =  this.UnselectedText;
			}
			int pos = -1;
			for(int i = 0; i < this.comboBox1.Items.Count; i++)
			{
				if(val == this.comboBox1.GetItemText(this.comboBox1.Items[i]))
				{
					pos = i;
					break;
				}
			}
			if(pos >= 0)
			{
				this.comboBox1.SelectedIndex = pos;
				this.sValue = comboBox1.SelectedValue.ToString();
			}
			else
			{
				this.sValue = "";
			}
			this.SetToolTip();
		}

		/// <summary>
		/// Puts the full item text in the combo box tooltip so text cut off by the width can still
		/// be read.
		/// </summary>
		private void SetToolTip()
		{
			this.toolTip1.SetToolTip(this.comboBox1, this.comboBox1.Text);
            this.comboBox1.Invalidate();
		}
		

		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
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

		#region 组件设计器生成的代码
		/// <summary> 
		/// 设计器支持所需的方法 - 不要使用代码编辑器 
		/// 修改此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.comboBox1 = new System.Windows.Forms.ComboBox();
            this.lblCaption = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.lblComboBox = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // comboBox1
            // 
            this.comboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox1.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf;
            this.comboBox1.Location = new System.Drawing.Point(171, 0);
            this.comboBox1.Name = "comboBox1";
            this.comboBox1.Size = new System.Drawing.Size(136, 20);
            this.comboBox1.TabIndex = 0;
            this.comboBox1.TabStop = false;
            this.comboBox1.Visible = false;
            this.comboBox1.SelectedIndexChanged += new System.EventHandler(this.comboBox1_SelectedIndexChanged);
            this.comboBox1.Leave += new System.EventHandler(this.comboBox1_Leave);
            this.comboBox1.Enter += new System.EventHandler(this.comboBox1_Enter);
            this.comboBox1.MouseEnter += new System.EventHandler(this.comboBox1_MouseEnter);
            this.comboBox1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.comboBox1_KeyDown);
            this.comboBox1.TextChanged += new System.EventHandler(this.comboBox1_TextChanged);
            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 0);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(48, 20);
            this.lblCaption.TabIndex = 1;
            this.lblCaption.Text = "下拉框:";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblCaption.Resize += new System.EventHandler(this.lblCaption_Resize);
            // 
            // lblComboBox
            // 
            this.lblComboBox.Location = new System.Drawing.Point(62, 4);
            this.lblComboBox.Name = "lblComboBox";
            this.lblComboBox.Size = new System.Drawing.Size(41, 18);
            this.lblComboBox.TabIndex = 2;
            this.lblComboBox.Text = "label1";
            this.lblComboBox.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblComboBox.Click += new System.EventHandler(this.lblComboBox_Click);
            // 
            // ExComboBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblComboBox);
            this.Controls.Add(this.comboBox1);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExComboBox";
            this.Size = new System.Drawing.Size(310, 28);
            this.BackColorChanged += new System.EventHandler(this.ExComboBox_BackColorChanged);
            this.Resize += new System.EventHandler(this.ExComboBox_Resize);
            this.Enter += new System.EventHandler(this.ExComboBox_Enter);
            this.ResumeLayout(false);

		}
		#endregion

		private void ExComboBox_Resize(object sender, System.EventArgs e)
		{
		    this.ResizeSelf();
		}

		// 重要信息改变通知父窗体
		private void ParentFormChangeCondition()
		{
			ControlHelper.SetEditFormChanged(this);
			if (this.ParentForm == null)
			{
				return;
			}

			System.Reflection.PropertyInfo prop = this.ParentForm.GetType().GetProperty("HasChanged");
			if (prop != null)
			{
				prop.SetValue(this.ParentForm, true, null);
			}
		}

		/// <summary>
		/// Runs on every text change, typed or programmatic, so the parent form is marked changed
		/// and the label stays in sync.
		/// </summary>
		private void comboBox1_TextChanged(object sender, System.EventArgs e)
		{
			ParentFormChangeCondition();
            this.lblComboBox.Text = this.comboBox1.Text;
		}

		/// <summary>
		/// comboBoxSelectedIndexChanged listeners run before sValue is refreshed, while
		/// ValueChanged listeners run after it and see the new value.
		/// </summary>
		private void comboBox1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
            if (comboBoxSelectedIndexChanged != null)
            {
                this.comboBoxSelectedIndexChanged(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "comboBoxSelectedIndexChanged", e));
            }
			this.SetComboBoxValue(this.comboBox1.Text);
            this.lblComboBox.Text = this.comboBox1.Text;
            ParentFormChangeCondition();
            if (ValueChanged != null)
            {
                ValueChanged(this, e);
            }

			if(comboBox1.SelectedIndex<0)
			{
				return;
			}

			this.SetToolTip();
		}

		//当控件失去了焦点，要激活的事件
        private void comboBox1_Leave(object sender, System.EventArgs e)
        {
			this.SetComboBoxValue(this.comboBox1.Text);
            if (TextLeave != null)
            {
                TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
            }
			if (expandOnFocus)
			{
				comboBox1.DroppedDown = false;
            }
            this.lblComboBox.Visible = true;
            this.comboBox1.Visible = false;
            this.lblComboBox.Text = this.comboBox1.Text;
        }

		//当按回车键时，实现运用“切换焦点”的功能来实现类似WINDOWS软件的基本要求
		private void comboBox1_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			if (e.KeyCode ==System.Windows.Forms.Keys.Return && IsEnterGoNextControl )
			{
				if (this.ExpandOnFocus)
				{
					this.comboBox1.DroppedDown = !(this.comboBox1.DroppedDown);
					this.comboBox1.DroppedDown = !(this.comboBox1.DroppedDown);
				}
				System.Windows.Forms.SendKeys.Send("{Tab}");
			}
			else
			{
				if (this.ExpandOnFocus)
				{
					if (this.comboBox1.DroppedDown == false)
					{
						this.comboBox1.DroppedDown = true;
					}
				}
			}
		}

		public void Clear()
		{
		}

		/// <summary>
		/// The change handler is called directly, so value refresh and events happen even when the
		/// index was already selected; ValueChanged listeners then get null EventArgs.
		/// </summary>
		public void SelectIndex(int index)
		{
			comboBox1.SelectedIndex = index;

			this.comboBox1_SelectedIndexChanged(this.GetType().ToString(), null);
		}

		/// <summary>
		/// Reads back as "True" or "False". The setter parses through Tools.GetBoolColumnValue, and
		/// any failure disables the combo box; TabStop follows the enabled state.
		/// </summary>
		public string EnableControl
		{
			get
			{
				return comboBox1.Enabled.ToString();
			}
			set
			{
				bool bEnable = false;

				try
				{
					bEnable = Tools.GetBoolColumnValue(value);
				}
				catch
				{
					bEnable = false;
				}

				comboBox1.Enabled = bEnable;
				this.TabStop = comboBox1.Enabled;
			}
		}

        /// <summary>
        /// The caption turns dark blue while the combo box is enabled, and a line is drawn under
        /// the value label as an underline.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            if (EnableControl == bool.TrueString)
            {
                lblCaption.ForeColor = Color.DarkBlue;
            }
            else
            {
                lblCaption.ForeColor = Color.Black;
            }
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), lblComboBox.Location.X, lblComboBox.Height + 1, lblComboBox.Location.X + lblComboBox.Width, lblComboBox.Height + 1);
        }

		private void comboBox1_Validating(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (comboBox1.SelectedValue == null)//要判断输入值是否正确
			{
				e.Cancel = true;
			}
		}
		public string SelectedValue 
		{
			set
			{
				SelectByValue(value);
			}
		}

		// 根据"value"在combox中选择合适的项目
		public void SelectByValue(string selectValue)
		{
			DataTable table = comboBox1.DataSource as DataTable;
			if (table == null)
			{
				return;
			}
			if (table.Columns["Value"] == null)
			{
				return;
			}
			for (int i = 0; i < table.Rows.Count; i++)
			{
				string value1 = table.Rows[i]["Value"].ToString();
				if (selectValue == value1)
				{
					comboBox1.SelectedIndex = i;
                    this.lblComboBox.Text = this.comboBox1.Text;
				}
			}
		}
		private void lblCaption_Resize(object sender, System.EventArgs e)
		{
            this.ResizeSelf();
		}

		private void comboBox1_MouseEnter(object sender, System.EventArgs e)
		{
			SetToolTip();
		}

		/// <summary>
		/// Opening the list on entry lets the user pick an item with the keyboard alone.
		/// </summary>
		private void comboBox1_Enter(object sender, System.EventArgs e)
		{
			//当控件获得了焦点，如果要求当获得了焦点时控件中能自动下拉，实现通过键盘就可以传送数据的功能
			if (this.expandOnFocus)
			{
				this.comboBox1.DroppedDown = true;
			}
		}

		/// <summary>
		/// Exposes the selected index as text, not the item value; "-1" clears the selection and
		/// non-numeric text makes Convert.ToInt32 throw.
		/// </summary>
		public string QueryValue
		{
			get
			{
				return comboBox1.SelectedIndex.ToString();
			}
			set
			{
				comboBox1.SelectedIndex = Convert.ToInt32(value);
			}
		}

		/// <summary>
		/// Stored only, for ColSpan.
		/// </summary>
		int conSpan = 1;
        public int ColSpan
        {
            get
            {
            	return conSpan;
            }
            set
            {
            	conSpan = value;
            }
        }

        /// <summary>
        /// A disabled combo box stays hidden behind the label; otherwise the combo box is swapped
        /// in and focused.
        /// </summary>
        private void lblComboBox_Click(object sender, EventArgs e)
        {
            if (this.comboBox1.Enabled == true)
            {
                lblComboBox.Visible = false;
                comboBox1.Visible = true;
                comboBox1.Focus();
            }
        }

        private void ExComboBox_Enter(object sender, EventArgs e)
        {
            if (this.comboBox1.Enabled == true)
            {
                lblComboBox.Visible = false;
                comboBox1.Visible = true;
                comboBox1.Focus();
            }
        }
       

        //设置显示框背景色
        private void ExComboBox_BackColorChanged(object sender, EventArgs e)
        {
            lblCaption.BackColor = this.BackColor;
            lblComboBox.BackColor = this.BackColor;
        }

        private void CustomApplyUIText()
        {
            this.lblComboBox.Text = string.Empty;
        }

        /// <summary>
        /// Loads resource texts; in the constructor, CustomApplyUIText then blanks lblComboBox
        /// again.
        /// </summary>
        private void ApplyUIText() {
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExComboBox_lblCaption_Text;
            this.lblComboBox.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExComboBox_lblComboBox_Text;
        }
	}
}
