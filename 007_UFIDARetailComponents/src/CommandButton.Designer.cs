using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Reflection;
using System.Xml;


using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
	public class CommandButton : System.Windows.Forms.UserControl
	{
	
		public event CustomEventHandler onMoveNextClick;
		public event CustomEventHandler onMovePriClick;
		public event CustomEventHandler onFinishClick;
		public event CustomEventHandler onAfterFinishClick;
		public event CustomEventHandler onQuitClick;
		public event CustomEventHandler onDelClick;
		public event CustomEventHandler onSerialClick;
        public event CustomEventHandler onTempSaveClick;

		// 页面数量
		private int m_nPageSize = 20;
		private string m_sIsSeque = "1";
		private string m_sProductID = "";	// 产品ID

		// 是否启用设置项
		private bool[] CmdBtnVis = new bool[]{true,true,true,true,true,true,true,true,true,true};


		private System.Windows.Forms.Button btnPri;
		private System.Windows.Forms.Button btnNext;
		private System.Windows.Forms.Button btnFinish;
		private System.Windows.Forms.Button btnQuit;
        private System.Windows.Forms.Button btnSerialNo;
        private System.Windows.Forms.Button btnTempSave;
		private int m_nHasSerialNo = 0;
		private int m_nSequeNumber = 0;
		private int	m_nSequeLength = 0;		// 序列号长度
		private System.Xml.XmlElement m_elSequeData = null;
		private System.Xml.XmlElement m_elInitData = null;

		//Out Lookup or Other

		private int m_nLookup = 0;
		private System.Windows.Forms.ToolTip toolTip1;
        private Button btnDel;
        private FlowLayoutPanel flowLayoutPanelButtons;
        
		private System.ComponentModel.IContainer components;

		private Control _DefaultButton;
    
		public CommandButton()
		{	
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
			ApplyUIText();
            CustomApplyUIText();
			ReLayoutButton();

            if (System.Threading.Thread.CurrentThread.CurrentUICulture.Name == "en-US")
            {
                foreach (Control ctrl in flowLayoutPanelButtons.Controls)
                {
                    if (ctrl is IButtonControl)
                    {
                        ctrl.Width = (int)(ctrl.Width * 1.1);
                    }
                }
            }
		}
        private int _i_returnvalue;

		/// <summary> 
		/// Clean up any resources being used.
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
  

		# region Public Properties 
		public string DefaultButton
		{
			set{
				if(value != null && value.Length > 0)
				{
					foreach(Control but in this.Controls)
					{
						if(but.Text.IndexOf(value) >= 0)
						{
							_DefaultButton = but;
							break;
						}
					}
				}
			}
		}

		public string ControlValue
		{
			get
			{
				return "";
			}
			set
			{}
		}

		public string Caption
		{
			get
			{
				return "";
			}
			set
			{}
		}
		
		public Button FinishButton
		{
			get
			{
				return btnFinish;
			}
		}

		public Button TempSaveButton
        {
            get
            {
                return btnTempSave;
            }
        }

        public Button NextButton
		{
			get
			{
				return btnNext;
			}
		}

		public Button PreviousButton
		{
			get
			{
				return btnPri;
			}
		}

		public string ProductID
		{
			get {return m_sProductID;}
			set {m_sProductID=value;}
		}

		public string HaveSerialNo
		{
			get {return m_nHasSerialNo.ToString();}
			set {
				if (value=="") value = "0";
				m_nHasSerialNo=Convert.ToInt32(double.Parse(value));}
		}

		public string Lookup
		{
			get {return m_nLookup.ToString();}
			set {
				if (value=="") value = "0";
				m_nLookup=Convert.ToInt32(double.Parse(value));}
		}

		public string SequeNumber
		{
			get {return m_nSequeNumber.ToString();}
			set {
				if (value=="") value = "0";
				m_nSequeNumber=Convert.ToInt32(double.Parse(value));}
		}

		public string IsSeque
		{
			get {return m_sIsSeque;}
			set {
				if(value != null && value.Length > 0)
					m_sIsSeque = value;
				else
					m_sIsSeque = "1";
			}
		}

		public string SequeLength
		{
			get {return m_nSequeLength.ToString();}
			set {
				if (value=="") value = "0";
				m_nSequeLength=Convert.ToInt32(double.Parse(value));}
		}

		public string PageSize
		{
			get {return m_nPageSize.ToString();}
			set {
				if (value=="") value = "0";
				m_nPageSize=Convert.ToInt32(double.Parse(value));}
		}

		public string SequeData
		{
			get {
				if (m_elSequeData==null) return "<Root />";
				else return this.m_elSequeData.OuterXml;
			}
			set {
				string sOut;
				if (value =="")
					sOut = "<Root />";
				else
					sOut = value;

				XmlDocument doc = new XmlDocument();
				doc.LoadXml(sOut);
				m_elSequeData = doc.DocumentElement;
			}
		}
		public string MyText
		{
			get
			{
				return "";
			}
		}
		# endregion

		# region Public Methods 
		public void InitControl(System.Xml.XmlElement Node)
		{
            this.m_elInitData = (System.Xml.XmlElement)Node.Clone();
            this.m_nHasSerialNo = Common.Tools.GetIntAttribute(Node, "HasSerialButton");
            this.m_nLookup = Common.Tools.GetIntAttribute(Node, "Lookup");
			this.btnSerialNo.Visible = (m_nHasSerialNo == 1);
			this.m_nPageSize = Common.Tools.GetIntAttribute(Node, "PageSize");
			this.ReLayoutButton();
		}
		#endregion

		# region 内部方法
		private void	ReLayoutButton()
		{
			this.btnSerialNo.Visible = (this.m_nHasSerialNo == 1);
			this.btnFinish.Visible = (this.m_nLookup == 0);
		}
		# endregion

		#region Windows Form Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CommandButton));
            this.btnSerialNo = new System.Windows.Forms.Button();
            this.btnPri = new System.Windows.Forms.Button();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnFinish = new System.Windows.Forms.Button();
            this.btnQuit = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.btnTempSave = new System.Windows.Forms.Button();
            this.btnDel = new System.Windows.Forms.Button();
            this.flowLayoutPanelButtons = new System.Windows.Forms.FlowLayoutPanel();
            this.flowLayoutPanelButtons.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnSerialNo
            // 
            this.btnSerialNo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSerialNo.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnSerialNo.Location = new System.Drawing.Point(520, 37);
            this.btnSerialNo.Name = "btnSerialNo";
            this.btnSerialNo.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnSerialNo.Size = new System.Drawing.Size(88, 28);
            this.btnSerialNo.TabIndex = 0;
            this.btnSerialNo.Tag = "0";
            this.btnSerialNo.Text = "序列号(&S)";
            this.btnSerialNo.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnSerialNo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnSerialNo, "添加或者显示当前明细行的序列号集");
            this.btnSerialNo.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnSerialNo.Click += new System.EventHandler(this.btnSerialNo_Click);
            // 
            // btnPri
            // 
            this.btnPri.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPri.Image = ((System.Drawing.Image)(resources.GetObject("btnPri.Image")));
            this.btnPri.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnPri.Location = new System.Drawing.Point(50, 3);
            this.btnPri.Name = "btnPri";
            this.btnPri.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnPri.Size = new System.Drawing.Size(88, 28);
            this.btnPri.TabIndex = 2;
            this.btnPri.Tag = "2";
            this.btnPri.Text = "上一条(&P)";
            this.btnPri.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnPri.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnPri, "上一条记录");
            this.btnPri.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnPri.Click += new System.EventHandler(this.btnPri_Click);
            // 
            // btnNext
            // 
            this.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNext.Image = ((System.Drawing.Image)(resources.GetObject("btnNext.Image")));
            this.btnNext.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnNext.Location = new System.Drawing.Point(144, 3);
            this.btnNext.Name = "btnNext";
            this.btnNext.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnNext.Size = new System.Drawing.Size(88, 28);
            this.btnNext.TabIndex = 1;
            this.btnNext.Tag = "1";
            this.btnNext.Text = "下一条(&N)";
            this.btnNext.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnNext, "下一条记录");
            this.btnNext.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnFinish
            // 
            this.btnFinish.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFinish.Image = ((System.Drawing.Image)(resources.GetObject("btnFinish.Image")));
            this.btnFinish.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnFinish.Location = new System.Drawing.Point(332, 3);
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnFinish.Size = new System.Drawing.Size(88, 28);
            this.btnFinish.TabIndex = 0;
            this.btnFinish.Tag = "0";
            this.btnFinish.Text = "完成(&F)";
            this.btnFinish.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnFinish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnFinish, "保存当前编辑的数据");
            this.btnFinish.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnFinish.Click += new System.EventHandler(this.btnFinish_Click);
            // 
            // btnQuit
            // 
            this.btnQuit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnQuit.Image = ((System.Drawing.Image)(resources.GetObject("btnQuit.Image")));
            this.btnQuit.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnQuit.Location = new System.Drawing.Point(426, 3);
            this.btnQuit.Name = "btnQuit";
            this.btnQuit.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnQuit.Size = new System.Drawing.Size(88, 28);
            this.btnQuit.TabIndex = 3;
            this.btnQuit.Tag = "3";
            this.btnQuit.Text = "退出(&Q)";
            this.btnQuit.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnQuit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnQuit, "退出明细编辑窗口");
            this.btnQuit.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnQuit.Click += new System.EventHandler(this.btnQuit_Click);
            // 
            // btnTempSave
            // 
            this.btnTempSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnTempSave.Image = ((System.Drawing.Image)(resources.GetObject("btnTempSave.Image")));
            this.btnTempSave.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnTempSave.Location = new System.Drawing.Point(238, 3);
            this.btnTempSave.Name = "btnTempSave";
            this.btnTempSave.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnTempSave.Size = new System.Drawing.Size(88, 28);
            this.btnTempSave.TabIndex = 6;
            this.btnTempSave.Tag = "6";
            this.btnTempSave.Text = "暂存(&S)";
            this.btnTempSave.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnTempSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnTempSave, "暂存");
            this.btnTempSave.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnTempSave.Click += new System.EventHandler(this.btnTempSave_Click);
            // 
            // btnDel
            // 
            this.btnDel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnDel.Image = ((System.Drawing.Image)(resources.GetObject("btnDel.Image")));
            this.btnDel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnDel.Location = new System.Drawing.Point(520, 3);
            this.btnDel.Name = "btnDel";
            this.btnDel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnDel.Size = new System.Drawing.Size(88, 28);
            this.btnDel.TabIndex = 4;
            this.btnDel.Tag = "4";
            this.btnDel.Text = "删除(&D)";
            this.btnDel.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnDel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.toolTip1.SetToolTip(this.btnDel, "删除当前明细行.新添加的行,不起作用");
            this.btnDel.Visible = false;
            this.btnDel.VisibleChanged += new System.EventHandler(this.CommandVisibleChanged);
            this.btnDel.Click += new System.EventHandler(this.btnDel_Click);
            // 
            // flowLayoutPanelButtons
            // 
            this.flowLayoutPanelButtons.Controls.Add(this.btnDel);
            this.flowLayoutPanelButtons.Controls.Add(this.btnQuit);
            this.flowLayoutPanelButtons.Controls.Add(this.btnFinish);
            this.flowLayoutPanelButtons.Controls.Add(this.btnTempSave);
            this.flowLayoutPanelButtons.Controls.Add(this.btnNext);
            this.flowLayoutPanelButtons.Controls.Add(this.btnPri);
            this.flowLayoutPanelButtons.Controls.Add(this.btnSerialNo);
            this.flowLayoutPanelButtons.Dock = System.Windows.Forms.DockStyle.Fill;
            this.flowLayoutPanelButtons.Location = new System.Drawing.Point(5, 5);
            this.flowLayoutPanelButtons.Name = "flowLayoutPanelButtons";
            this.flowLayoutPanelButtons.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.flowLayoutPanelButtons.Size = new System.Drawing.Size(574, 39);
            this.flowLayoutPanelButtons.TabIndex = 5;
            // 
            // CommandButton
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.flowLayoutPanelButtons);
            this.Name = "CommandButton";
            this.Padding = new System.Windows.Forms.Padding(5);
            this.Size = new System.Drawing.Size(584, 49);
            this.flowLayoutPanelButtons.ResumeLayout(false);
            this.ResumeLayout(false);

		}
        #endregion

        #region  出发事件 
		private void btnPri_Click(object sender, System.EventArgs e)
		{
			_detailCommand = DetailCommand.Previous;
			if ( this.onMovePriClick != null ) {
				this.onMovePriClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onMovePriClick",e));
			}
		}

		private void btnNext_Click(object sender, System.EventArgs e)
		{
			_detailCommand = DetailCommand.Next ;
			if ( this.onMoveNextClick != null ) {
				this.onMoveNextClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onMoveNextClick",e));
			}
		}

        private void btnTempSave_Click(object sender, System.EventArgs e)
        {
            _detailCommand = DetailCommand.TempSave;
            if (this.onTempSaveClick != null)
            {
                this.onTempSaveClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name, this.GetType().ToString(), "onTempSaveClick", e));
            }
        }

		private void btnFinish_Click(object sender, System.EventArgs e)
		{
			_detailCommand = DetailCommand.Finish ;
			if ( this.onFinishClick != null ) {
				this.onFinishClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onFinishClick",e));
			}
		}

		private void btnQuit_Click(object sender, System.EventArgs e)
		{
			_detailCommand = DetailCommand.Exit ;
			if ( this.onQuitClick != null ) {
				this.onQuitClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onQuitClick",e));
			}
		}

		private void btnDel_Click(object sender, System.EventArgs e)
		{
			_detailCommand = DetailCommand.Delete ;
			if ( this.onDelClick != null ) {
				this.onDelClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onDelClick",e));
			}
		}

		private void btnSerialNo_Click(object sender, System.EventArgs e)
		{
			//  变量初始化
			this.GatheringData();
			
			// 检查产品ID是否正确
            if (m_sProductID == "")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0169);
				return;
			}

			// 检查是否启用序列号管理 
			if ("true,True,TRUE,1".IndexOf(m_sIsSeque) < 0)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0170);
				return;
			}

			//检查序列号数
			if (this.m_nSequeNumber== 0)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0171);
				return;
			}

			//检查序列号长度
			if (this.m_nSequeLength == 0)
			{
				int nLen = Common.Tools.GetIntAttribute(this.m_elSequeData, "SerialNoLen");
				if (nLen ==0)
				{
					RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0172);
					return;
				}
				else
					m_nSequeLength = nLen;
			}

			//初始化表格
			frmSeque frm = new frmSeque();
			frm.SequeNumber = m_nSequeNumber;
			frm.SequeLength = m_nSequeLength;
			frm.PageSize = m_nPageSize;
			frm.SequeData = m_elSequeData;

			frm.InitForm();
			frm.ShowDialog();

			// 输出参数
			if (frm.DialogResult == DialogResult.OK)
			{
				this.m_elSequeData = frm.SequeData;
				if ( this.onSerialClick != null ) {
					this.onSerialClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onSerialClick",m_elSequeData.OuterXml,e));
				}
			}
		}

        # endregion
		private void GatheringData()
		{
			foreach(XmlElement nd in this.m_elInitData.ChildNodes)
			{
				// 给初始化的控件赋值
				this.AssignValue(nd);
			}
		}

		private void AssignValue(System.Xml.XmlElement nd)
		{
			string ndValue	= Tools.GetStringAttribute(nd, "值");
			string ndProp	= Tools.GetStringAttribute(nd, "属性");
			string ndType	= Tools.GetStringAttribute(nd, "类型");

			// 根据值名的格式, 处理对应的控件的属性
			string[] sArray = ndValue.Split('.');
            string sPropName = "ControlValue";
            string sValue = "";
			if (sArray.Length == 2)
				sPropName = sArray[1];
            
			// 根据控件的名称, 找到控件
			Control c = FindControl(sArray[0],this.FindForm());

			// 处理控件的值
            // BUG 2088 Form:明细编辑框中点击汇率输入框时，启用序列号功能时弹出异常对话框
            if (c != null) 
            {
                sValue = c.GetType().InvokeMember(sPropName, BindingFlags.GetProperty, null, c, null).ToString();
            }

			// 处理当前控件的值
			this.GetType().InvokeMember(ndProp, BindingFlags.SetProperty, null,this, new object[] {sValue});
		}

		private Control FindControl(string ControlName, System.Windows.Forms.Form FindForm)
		{
			foreach(Control c in FindForm.Controls)
			{
				if (c.Name.ToLower() == ControlName.ToLower())
					return c;
				else if (c is System.Windows.Forms.Panel)
				{
					foreach(Control c1 in c.Controls)
					{
						if (c1.Name.ToLower() == ControlName.ToLower())
							return c1;
					}
				}
			}
			return null;
		}

		private void CommandVisibleChanged(object sender, EventArgs e)
		{
			try{
				System.Windows.Forms.Control btn = sender as System.Windows.Forms.Control;
				if (btn != null||btn.Tag != null)
				{
					int nBtn = Convert.ToInt32(btn.Tag);
					if (nBtn < 10) this.CmdBtnVis[nBtn] = btn.Visible;
				}
			}catch{}
		}

		public void AfterFinishClick(System.Data.DataRow dr)
		{
			if ( this.onAfterFinishClick != null ) {
				this.onAfterFinishClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name,this.GetType().ToString(),"onAfterFinishClick",dr));
			}
		}

		private void groupBox1_Enter(object sender, System.EventArgs e)
		{
			if ( _DefaultButton != null  ){
				if ( _DefaultButton.CanSelect )
					_DefaultButton.Select();
				else
					this.btnNext.Select();
			}
		}

		public void SetAddMode()
		{
            this.PreviousButton.Visible = false;
            this.NextButton.Visible = false;
		}

        public void SetTempSaveVisible(bool visible)
        {
            this.btnTempSave.Visible = visible;
        }
        // 定义自己的事件处理器，用于传出命令，这是明细框处理而使用的
        public event DetailCommandEventHandler onCommandDone;

        private DetailCommand _detailCommand = DetailCommand.Undefined;
        public DetailCommand DetailCommand
        {
            get { return _detailCommand; }
            set { _detailCommand = value; }
        }
        
        //触发的事件定义
        public int ReturnValueFromEvent
        {
            get { return _i_returnvalue; }
            set
            {
                _i_returnvalue = value;
                //条件修改如下， 因为需要用到-98进行明细码型的重置
                if (onCommandDone != null && _i_returnvalue >= 0)
                {
                    onCommandDone(this, new DetailCommandEventArgs(_detailCommand, null));
                }
            }
        }
        public void FocusCommand(DetailCommand iCmd)
        {
            switch (iCmd)
            {
                case DetailCommand.First:
                case DetailCommand.Last:
                case DetailCommand.SerialNumber:
                    break;
                case DetailCommand.Exit:
                    this.btnQuit.Select();
                    break;
                case DetailCommand.Delete:
                    if (this.btnDel.CanSelect)
                        btnDel.Select();
                    else
                        btnNext.Select();

                    break;
                case DetailCommand.Next:
                    this.btnNext.Select();
                    break;
                case DetailCommand.Previous:
                    this.btnPri.Select();
                    break;
                case DetailCommand.Finish:
                    if (!this.btnFinish.CanSelect)
                        this.btnNext.Select();
                    else
                        this.btnFinish.Select();
                    break;
                default:
                    break;
            }
        }

        public IButtonControl GetButton(DetailCommand iCmd)
        {
            switch (iCmd)
            {
                case DetailCommand.Exit:
                    return this.btnQuit;
                case DetailCommand.Finish:
                case DetailCommand.Ok:
                case DetailCommand.Save:
                case DetailCommand.Add:
                case DetailCommand.New:
                case DetailCommand.Edit:
                case DetailCommand.SetGridBizData:
                    return this.btnFinish;
                case DetailCommand.Previous:
                    return this.btnPri;
                case DetailCommand.Next:
                    return this.btnNext;
                case DetailCommand.Delete:
                    return this.btnDel;
            }
            return null ;
        }
        public void SetCommand(DetailCommand iCmd, bool bEnabled)
        {
            switch (iCmd)
            {
                case DetailCommand.First:
                case DetailCommand.Last:
                case DetailCommand.SerialNumber:
                    break;
                case DetailCommand.Exit:
                    this.btnQuit.Enabled = bEnabled;
                    break;
                case DetailCommand.Delete:
                    this.btnDel.Enabled = bEnabled;
                    if ((!bEnabled) && (btnDel.Focused))
                        FocusCommand(DetailCommand.Next);
                    break;
                case DetailCommand.Next:
                    this.btnNext.Enabled = bEnabled;
                    break;
                case DetailCommand.Previous:
                    this.btnPri.Enabled = bEnabled;
                    break;
                case DetailCommand.Finish:
                    this.btnFinish.Enabled = bEnabled;
                    if ((!bEnabled) && (btnFinish.Focused))
                        FocusCommand(DetailCommand.Next);
                    break;
                default:
                    break;
            }        
        }
        private string _s_enablefinish;
        public string EnableFinish
        {
            get { return _s_enablefinish; }
            set { _s_enablefinish = value; }
        }
        private string _s_enabledelete;
        public string EnableDelete
        {
            get { return _s_enabledelete; }
            set { _s_enabledelete = value; }
        }
        public bool ReadOnly
        {
            get
            {
                return !btnFinish.Enabled;
            }
        }
        private void CustomApplyUIText()
        {
            toolTip1.SetToolTip(this.btnDel, UFIDA_Retail_Components.RES_STR_INFO_0352);
            toolTip1.SetToolTip(this.btnQuit, UFIDA_Retail_Components.RES_STR_INFO_0353);
            toolTip1.SetToolTip(this.btnFinish, UFIDA_Retail_Components.RES_STR_INFO_0354);
            toolTip1.SetToolTip(this.btnNext, UFIDA_Retail_Components.RES_STR_INFO_0355);
            toolTip1.SetToolTip(this.btnPri, UFIDA_Retail_Components.RES_STR_INFO_0343);
            toolTip1.SetToolTip(this.btnSerialNo, UFIDA_Retail_Components.RES_STR_INFO_0356);

            toolTip1.SetToolTip(this.btnTempSave, UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnTempSave_TooTips);
        }

        private void ApplyUIText()
        {
            this.btnSerialNo.Text = UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnSerialNo_Text;
            this.btnPri.Text = UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnPri_Text;
            this.btnNext.Text = UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnNext_Text;
            this.btnFinish.Text = UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnFinish_Text;
            this.btnQuit.Text = UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnQuit_Text;
            this.btnDel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_CommandButton_btnDel_Text;
            this.btnTempSave.Text = UFIDA_Retail_Components.RES_STR_INFO_0393;
            
        }
        
    
	}
}
