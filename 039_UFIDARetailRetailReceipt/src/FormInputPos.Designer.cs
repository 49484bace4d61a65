using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// FormInputPos 的摘要说明。
    /// </summary>
    public partial class FormInputPos
    {
        /// <summary>
        /// 必需的设计器变量
        /// </summary>
        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.TextBox txtInput;
        private UFIDA.Retail.Components.URefControl refControl;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器
        /// 修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.txtInput = new System.Windows.Forms.TextBox();
            this.refControl = new UFIDA.Retail.Components.URefControl();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(238, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(171, 8);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.Cancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(55, 8);
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.refControl);
            this.MainPanel.Size = new System.Drawing.Size(292, 95);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 123);
            this.BottomPanel.Size = new System.Drawing.Size(300, 57);
            // 
            // txtInput
            // 
            this.txtInput.ImeMode = System.Windows.Forms.ImeMode.Alpha;
            this.txtInput.Location = new System.Drawing.Point(10, 10);
            this.txtInput.MaxLength = 120;
            this.txtInput.Name = "txtInput";
            this.txtInput.Size = new System.Drawing.Size(237, 21);
            this.txtInput.TabIndex = 1;
            // 
            // refControl
            // 
            this.refControl.AllowExclude = false;
            this.refControl.AllowNull = false;
            this.refControl.AlwaysShowSelForm = false;
            this.refControl.AutoCaptionWidth = true;
            this.refControl.AutoTrim = true;
            this.refControl.BackColor = System.Drawing.Color.White;
            this.refControl.BackText = "";
            this.refControl.Caption = "标题";
            this.refControl.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.refControl.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.refControl.ClearTextWhenLeave = "true";
            this.refControl.ColSpan = 1;
            this.refControl.ControlValue = "";
            this.refControl.CustomDataGridDoubleClick = false;
            this.refControl.CustomSQL = null;
            this.refControl.CustomWhereCondition = null;
            this.refControl.EnableControl = "True";
            this.refControl.FillControlOnTextLeave = true;
            this.refControl.FocusOnFilter = false;
            this.refControl.Font = new System.Drawing.Font("宋体", 10.5F);
            this.refControl.Format = null;
            this.refControl.FormatType = null;
            this.refControl.IgnoreTextChange = false;
            this.refControl.InincludedSQL = "";
            this.refControl.InitControlValueSQL = null;
            this.refControl.IsChangeSize = false;
            this.refControl.IsExclude = false;
            this.refControl.IsGetNameByID = false;
            this.refControl.IsShowType = false;
            this.refControl.IsTouchPanelStyle = true;
            this.refControl.LMark = "";
            this.refControl.Location = new System.Drawing.Point(7, 28);
            this.refControl.MaxSelectCount = int.MaxValue;
            this.refControl.MultiSelect = 0;
            this.refControl.Name = "refControl";
            this.refControl.Operator = "";
            this.refControl.PageNumber = null;
            this.refControl.ParentCondition = "";
            this.refControl.ParserParentCondition = "";
            this.refControl.QueryValue = "{##}{##}";
            this.refControl.RefElementHeight = 60;
            this.refControl.RefElementWidth = 80;
            this.refControl.RefID = "";
            this.refControl.RefName = "";
            this.refControl.RefNo = "";
            this.refControl.ResultXMl = "";
            this.refControl.RMark = "";
            this.refControl.SelectedDataSet = null;
            this.refControl.SelectedPanelHeight = 100;
            this.refControl.SelectedPanelVisible = false;
            this.refControl.SelectForm = null;
            this.refControl.SelectFormHeight = 480;
            this.refControl.SelectFormWidth = 640;
            this.refControl.ShowBtnClear = true;
            this.refControl.ShowFilterCondition = true;
            this.refControl.ShowSelectForm = true;
            this.refControl.Size = new System.Drawing.Size(276, 32);
            this.refControl.TabIndex = 1;
            this.refControl.TempalteID = "";
            this.refControl.TextMaxLen = "256";
            this.refControl.ToolTips = "标题";
            this.refControl.TypeTemplateID = "";
            this.refControl.UseTextValue = false;
            // 
            // FormInputPos
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(300, 180);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormInputPos";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "frmInputBox";
            this.Shown += new System.EventHandler(this.FormInputPos_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FormInputPos_FormClosed);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
