/*
 * Provides a find dialog for locating records. The target list is filled from the configuration
 * node. Each edit of the value box, and each press of Previous or Next, raises InputChanged with
 * the selected target value, the typed text and a match index. The subscriber performs the search
 * and reports success through the event args' Found flag. Typing resets the index to 0, Next keeps
 * its increment only when a match was found, and Previous stops at 0.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using System.Data;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 定位窗口
	/// </summary>
	public class FrmLocate : System.Windows.Forms.Form
	{
        public event LocateInputChangedEventHandler InputChanged;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ListBox listBoxTarget;
        private System.Windows.Forms.TextBox txtValue;
		private System.Windows.Forms.Label labelValue;
		/// <summary>
		/// Which match, counting from 0, the subscriber should locate for the current text and
		/// target.
		/// </summary>
		private int _locateIndex;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Button btnNext;
		private System.Windows.Forms.Button btnPrevious;

		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.Container components = null;

        #region LocateInputChangedEvent

        public string InputText
        {
            get
            {
                return txtValue.Text;
            }
        }

		public int LocateIndex
		{
			get
			{
				return _locateIndex;
			}
			set
			{
				_locateIndex = value;
			}
		}
		#endregion

        public FrmLocate(XmlNode configNode)
        {
			InitializeComponent();
			ApplyUIText();
            this.BackColor = Style.Instance.MainFormColor;
			LoadConfiguration(configNode);
            // Needs at least one target; with an empty list this throws
            // ArgumentOutOfRangeException.
            listBoxTarget.SelectedIndex = 0;
        }

		/// <summary>
		/// 加载设置
		/// </summary>
		/// <param name="configNode"></param>
		private void LoadConfiguration(XmlNode configNode)
		{
			DataTable dtTarget = new DataTable();
			dtTarget.Columns.Add("Display", typeof(string));
			dtTarget.Columns.Add("Value", typeof(string));
			// Targets are the children of configNode's first child; each needs Display and Value
			// attributes, both resolved through DatabaseResourceHelper.
			XmlNode nodeTargets = configNode.ChildNodes[0];
			foreach (XmlNode node in nodeTargets.ChildNodes)
			{
				DataRow dr = dtTarget.NewRow();
				//applyUIText
				dr["Display"] = UFIDA.Retail.DBResource.DatabaseResourceHelper.GetString(node.Attributes["Display"].Value);
				dr["Value"] = UFIDA.Retail.DBResource.DatabaseResourceHelper.GetString(node.Attributes["Value"].Value);
				dtTarget.Rows.Add(dr);
			}
			this.listBoxTarget.DataSource = dtTarget;
			this.listBoxTarget.DisplayMember = "Display";
			this.listBoxTarget.ValueMember = "Value";
		}

		/// <summary>
		/// 清除所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.listBoxTarget = new System.Windows.Forms.ListBox();
            this.label1 = new System.Windows.Forms.Label();
            this.txtValue = new System.Windows.Forms.TextBox();
            this.btnClose = new System.Windows.Forms.Button();
            this.labelValue = new System.Windows.Forms.Label();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnPrevious = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // listBoxTarget
            // 
            this.listBoxTarget.Anchor = (System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left));
            this.listBoxTarget.ItemHeight = 12;
            this.listBoxTarget.Location = new System.Drawing.Point(16, 32);
            this.listBoxTarget.Name = "listBoxTarget";
            this.listBoxTarget.Size = new System.Drawing.Size(120, 40);
            this.listBoxTarget.TabIndex = 1;
            this.listBoxTarget.SelectedIndexChanged += new System.EventHandler(this.listBoxTarget_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(16, 8);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(100, 23);
            this.label1.TabIndex = 1;
            this.label1.Text = "定位目标:";
            // 
            // txtValue
            // 
            this.txtValue.Anchor = (System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right));
            this.txtValue.Location = new System.Drawing.Point(160, 32);
            this.txtValue.Name = "txtValue";
            this.txtValue.Size = new System.Drawing.Size(160, 21);
            this.txtValue.TabIndex = 0;
            this.txtValue.TextChanged += new System.EventHandler(this.txtValue_TextChanged);
            // 
            // btnClose
            // 
            this.btnClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClose.Location = new System.Drawing.Point(248, 88);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(72, 23);
            this.btnClose.TabIndex = 3;
            this.btnClose.Text = "关闭(&C)";
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // labelValue
            // 
            this.labelValue.Location = new System.Drawing.Point(160, 8);
            this.labelValue.Name = "labelValue";
            this.labelValue.Size = new System.Drawing.Size(100, 23);
            this.labelValue.TabIndex = 1;
            this.labelValue.Text = "值:";
            // 
            // btnNext
            // 
            this.btnNext.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnNext.Location = new System.Drawing.Point(168, 88);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(72, 23);
            this.btnNext.TabIndex = 3;
            this.btnNext.Text = "向下(&N)";
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnPrevious
            // 
            this.btnPrevious.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPrevious.Location = new System.Drawing.Point(88, 88);
            this.btnPrevious.Name = "btnPrevious";
            this.btnPrevious.Size = new System.Drawing.Size(72, 23);
            this.btnPrevious.TabIndex = 3;
            this.btnPrevious.Text = "向上(&F)";
            this.btnPrevious.Click += new System.EventHandler(this.btnPrevious_Click);
            // 
            // FrmLocate
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(338, 119);
            this.Controls.Add(this.txtValue);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.listBoxTarget);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.labelValue);
            this.Controls.Add(this.btnNext);
            this.Controls.Add(this.btnPrevious);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmLocate";
            this.Opacity = 0.9;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "定位";
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

		#endregion

		#region Private Method

		// 在目标DataGrid列表中定位
		private void listBoxTarget_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			labelValue.Text = String.Format(UFIDA_Retail_Components.RES_STR_INFO_0236, listBoxTarget.Text);
			// Switching target clears the value, which fires TextChanged when the box held text
			// and so resets the index and raises the event again.
			txtValue.Text = "";
		}

		// 触发InputChanged事件
		private void txtValue_TextChanged(object sender, System.EventArgs e)
		{
			LocateIndex = 0;
			FireInputChanged();
		}

		/// <summary>
		/// 关闭窗口
		/// </summary>
		private void btnClose_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		// 定位上一个符合条件的记录
		private void btnPrevious_Click(object sender, System.EventArgs e)
		{
			// Index 0 is the first match, so Previous does nothing there.
			if (LocateIndex > 0)
			{
				LocateIndex -= 1;
				FireInputChanged();
			}
		}

		// 定位下一个符合条件的记录
		private void btnNext_Click(object sender, System.EventArgs e)
		{
			// From index 2, Next asks for match 3; if the handler reports no match, the index
			// returns to 2.
			LocateIndex += 1;
			bool bFound = FireInputChanged();
			if (!bFound)
			{
				LocateIndex -= 1;
			}
		}

		private bool FireInputChanged()
		{
			// With no subscriber nothing is searched, and Next undoes its step.
			if (InputChanged == null)
				return false;
			// SelectedValue comes from the Value column bound in LoadConfiguration.
			string target = listBoxTarget.SelectedValue.ToString();
			LocateInputChangedEventArgs args = new LocateInputChangedEventArgs(target, InputText, LocateIndex);
			InputChanged(this, args);
			this.BringToFront();// 确保查找窗口在最前方
			// Found is read after every handler has run on the shared args, so the last handler's
			// setting decides the result.
			return args.Found;
		}
		#endregion

		private void CustomApplyUIText()
		{

		}

		private void ApplyUIText()
		{
			this.label1.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLocate_label1_Text;
			this.btnClose.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLocate_btnClose_Text;
			this.labelValue.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLocate_labelValue_Text;
			this.btnNext.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLocate_btnNext_Text;
			this.btnPrevious.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLocate_btnPrevious_Text;
			this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_FrmLocate_Text;
	
		}
	}
}
