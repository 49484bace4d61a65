/*
 * Modal dialog for choosing a sale type. The constructor applies resource texts and fills the
 * combo from a SQL query given as XML. OK looks up the ID that matches the chosen code, then
 * exposes the code, the ID and a confirmation flag to the caller. Cancel closes through
 * CancelButton and leaves that flag false.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Xml;
using System.Data;
using System.Reflection;

namespace UFIDA.Retail.RetailReceipt
{
	/// <summary>
	/// 销售类型选择
	/// </summary>
	public class frmSaleType : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private UFIDA.Retail.Components.ExComboBox cboSaleType;
		private System.ComponentModel.Container components;

		private string strSaleTypeID = "";			// 销售类型ID
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnOK;
		private string m_SaleTypeCode = "";			// 销售类型Code
		/// <summary>
		/// Set only in btnOK_Click, so it stays false when the dialog is cancelled.
		/// </summary>
		private bool m_SaleTypeOk;					// 销售类型是否确认
		/// <summary>
		/// 销售类型ID
		/// </summary>
		public string SaleTypeID
		{
			get{return strSaleTypeID;}
		}
		/// <summary>
		/// 销售类型Code
		/// </summary>
		public string SaleTypeCode
		{
			get{return m_SaleTypeCode;}
		}
		/// <summary>
		/// 销售类型是否确认
		/// </summary>
		public bool SaleTypeOk 
		{
			get { return m_SaleTypeOk; }
		}
		public frmSaleType()
		{
			//
			// Windows 窗体设计器支持所必需的
			//
			InitializeComponent();

			// Runs after InitializeComponent because it overwrites texts on controls created
			// there.
			ApplyUIText();
			InitForm();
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

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSaleType));
			this.label1 = new System.Windows.Forms.Label();
			this.cboSaleType = new UFIDA.Retail.Components.ExComboBox();
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnOK = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.label1.Location = new System.Drawing.Point(0, 41);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(300, 2);
			this.label1.TabIndex = 20;
			// 
			// cboSaleType
			// 
			this.cboSaleType.AutoCaptionWidth = false;
			this.cboSaleType.Caption = "销售类型：";
			this.cboSaleType.ColSpan = 1;
			this.cboSaleType.ControlValue = "";
			this.cboSaleType.ControlValueName = "";
			this.cboSaleType.EnableControl = "True";
			this.cboSaleType.ExpandOnFocus = false;
			this.cboSaleType.InincludedSQL = "";
			this.cboSaleType.Isclear = "1";
			this.cboSaleType.Location = new System.Drawing.Point(24, 12);
			this.cboSaleType.Mustinput = "";
			this.cboSaleType.MyText = "";
			this.cboSaleType.Name = "cboSaleType";
			this.cboSaleType.QueryValue = "-1";
			this.cboSaleType.SelectedIndex = -1;
			this.cboSaleType.Size = new System.Drawing.Size(250, 21);
			this.cboSaleType.TabIndex = 16;
			this.cboSaleType.TextMaxLen = "";
			this.cboSaleType.ToolTips = "销售类型:";
			this.cboSaleType.UnselectedText = "全部";
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
			this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnCancel.Location = new System.Drawing.Point(151, 46);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(80, 28);
			this.btnCancel.TabIndex = 22;
			this.btnCancel.Text = "取消(&C)";
			this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
			this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			// 
			// btnOK
			// 
			this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
			this.btnOK.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnOK.Location = new System.Drawing.Point(63, 46);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(80, 28);
			this.btnOK.TabIndex = 21;
			this.btnOK.Text = "确认(&O)";
			this.btnOK.TextAlign = System.Drawing.ContentAlignment.BottomRight;
			this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// frmSaleType
			// 
			this.AcceptButton = this.btnOK;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(294, 77);
			this.ControlBox = false;
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.cboSaleType);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.KeyPreview = true;
			this.Name = "frmSaleType";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "销售类型选择";
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// 初始化
		/// </summary>
		private void InitForm()
		{
			// Lists only enabled sale types whose model is not 2, with default types first; the
			// lookup in btnOK_Click repeats these filters.
			string strSaleTypeXml = "<InitParams Type=\"SQL\" Value=\"SELECT fchrSaleTypeName AS Display,fchrSaleTypeCode AS [Value] FROM SaleType WHERE ISNULL(fbitNoUsed,0) = 0 AND ISNULL(fintModel,1) != 2 Order by fbitDefault Desc\" NoAll=\"1\" />";
			XmlDocument docSaleType = new XmlDocument();
			docSaleType.LoadXml(strSaleTypeXml);
			cboSaleType.InitControl(docSaleType.DocumentElement);
		}
		/// <summary>
		/// Returns null for a null control, and GetProperty also returns null when no public
		/// property has that name.
		/// </summary>
		private PropertyInfo GetPropertyInfo(Control src,string propertyName)
		{
			if (src == null)
				return null;
			return src.GetType().GetProperty(propertyName);
		}

		private object GetPropertyValue(Control src,PropertyInfo prop)
		{
			return prop.GetValue(src, null);
		}
		/// <summary>
		/// An empty string is reported as DBNull.Value; any other value is returned unchanged.
		/// </summary>
		private object GetControlValue(Control c,string strProName)
		{
			PropertyInfo prop=GetPropertyInfo(c, strProName);
			object objValue = GetPropertyValue(c,prop);
			if (!objValue.Equals(""))
				return objValue;
			else
				return DBNull.Value;
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
			m_SaleTypeCode = Tools.GetStringColumnValue(this.GetControlValue(this.cboSaleType,"ControlValue"));
			// When no code is selected, strSaleTypeID keeps its previous value, which is "" on a
			// new form.
			if (!string.IsNullOrEmpty(m_SaleTypeCode))
			{
				// Single quotes in the code are doubled so the value stays inside the SQL string
				// literal.
				string strSaleType="SELECT fchrSaleTypeID FROM SaleType WITH(NOLOCK) WHERE ISNULL(fbitNoUsed,0) = 0 AND ISNULL(fintModel,1) != 2 AND fchrSaleTypeCode = '"+ m_SaleTypeCode.Replace("'", "''") +"'";
				object obj=SqlAccess.ExecuteScalar(SysPara.ConnectionString,CommandType.Text,strSaleType);
				strSaleTypeID = obj.ToString();
			}
			// Confirmation is recorded even when no sale type was chosen, so callers must check
			// SaleTypeCode separately.
			m_SaleTypeOk = true;
			this.DialogResult=DialogResult.OK;
			Close();
		}
		/// <summary>
		/// 设置界面显示文本
		/// </summary>
		private void ApplyUIText()
		{
			this.cboSaleType.Caption=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_cboSaleType_Caption;
			this.cboSaleType.ToolTips=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_cboSaleType_ToolTips;

			this.btnCancel.Text =UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_btnCancel_Text; 
			this.btnOK.Text =UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_btnOK_Text; 

			this.Text=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmSaleType_Text;
		}
	}
}
