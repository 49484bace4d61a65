namespace UFIDA.Retail.RetailReceipt
{
    partial class FormInputRef
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.TextBox txtInput;
        private UFIDA.Retail.Components.URefControl refControl;
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.txtInput = new System.Windows.Forms.TextBox();
            this.refControl = new UFIDA.Retail.Components.URefControl();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.refControl);
            this.MainPanel.Size = new System.Drawing.Size(324, 95);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(270, 0);
            this.btnClose.Visible = false;
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(214, 8);
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(126, 8);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 123);
            this.BottomPanel.Size = new System.Drawing.Size(332, 57);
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
            this.refControl.AutoCaptionWidth = false;
            this.refControl.AutoTrim = true;
            this.refControl.BackText = "";
            this.refControl.Caption = "标题";
            this.refControl.ClearTextWhenLeave = "true";
            this.refControl.ColSpan = 1;
            this.refControl.ControlValue = "";
            this.refControl.CustomDataGridDoubleClick = false;
            this.refControl.CustomSQL = null;
            this.refControl.CustomWhereCondition = null;
            this.refControl.EnableControl = "True";
            this.refControl.FillControlOnTextLeave = true;
            this.refControl.FocusOnFilter = false;
            this.refControl.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.refControl.Format = null;
            this.refControl.FormatType = null;
            this.refControl.IgnoreTextChange = false;
            this.refControl.InincludedSQL = "";
            this.refControl.InitControlValueSQL = null;
            this.refControl.IsExclude = false;
            this.refControl.IsGetNameByID = false;
            this.refControl.IsShowType = false;
            this.refControl.IsTouchPanelStyle = true;
            this.refControl.LMark = "";
            this.refControl.Location = new System.Drawing.Point(22, 28);
            this.refControl.MaxSelectCount = 2147483647;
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
            this.refControl.Size = new System.Drawing.Size(278, 33);
            this.refControl.TabIndex = 1;
            this.refControl.TempalteID = "";
            this.refControl.TextMaxLen = "256";
            this.refControl.ToolTips = "标题";
            this.refControl.TypeTemplateID = "";
            this.refControl.UseTextValue = false;
            // 
            // FormInputRef
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(332, 180);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormInputRef";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "frmInputBox";
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #region Property
        private string m_sRefName = "";
        private string m_sRefNo = "";
        private string m_sRefID = "";

        public string RefName
        {
            get { return this.m_sRefName; }
            set { this.m_sRefName = value; }
        }

        public string RefNo
        {
            get { return this.m_sRefNo; }
            set { this.m_sRefNo = value; }
        }

        public string RefID
        {
            get { return this.m_sRefID; }
            set { this.m_sRefID = value; }
        }

        public string TempalteID
        {
            get { return refControl.TempalteID; }
            set { refControl.TempalteID = value; }
        }

        private bool isAllowNull = true;

        public bool AllowNull
        {
            get { return isAllowNull; }
            set { isAllowNull = value; }
        }


        #endregion
    }
}
