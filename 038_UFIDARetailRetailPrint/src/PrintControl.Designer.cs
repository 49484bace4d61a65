namespace UFIDA.Retail.RetailPrint
{
    partial class PrintControl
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PrintControl));
            this.axPOSPrinter = new AxUFPOSPrintCtl.AxPOSPrinter();
            this.axPrintControl = new AxPRINTCONTROLLib.AxPrintControl();
            ((System.ComponentModel.ISupportInitialize)(this.axPOSPrinter)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.axPrintControl)).BeginInit();
            this.SuspendLayout();
            // 
            // axPOSPrinter
            // 
            this.axPOSPrinter.Enabled = true;
            this.axPOSPrinter.Location = new System.Drawing.Point(86, 185);
            this.axPOSPrinter.Name = "axPOSPrinter";
            this.axPOSPrinter.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axPOSPrinter.OcxState")));
            this.axPOSPrinter.Size = new System.Drawing.Size(75, 23);
            this.axPOSPrinter.TabIndex = 1;
            // 
            // axPrintControl
            // 
            this.axPrintControl.Enabled = true;
            this.axPrintControl.Location = new System.Drawing.Point(86, 83);
            this.axPrintControl.Name = "axPrintControl";
            this.axPrintControl.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axPrintControl.OcxState")));
            this.axPrintControl.Size = new System.Drawing.Size(100, 50);
            this.axPrintControl.TabIndex = 2;
            this.axPrintControl.SettingChanged += new AxPRINTCONTROLLib._DPrintControlEvents_SettingChangedEventHandler(this.axPrintControl_SettingChanged);
            // 
            // PrintControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.axPrintControl);
            this.Controls.Add(this.axPOSPrinter);
            this.Name = "PrintControl";
            this.Size = new System.Drawing.Size(292, 273);
            ((System.ComponentModel.ISupportInitialize)(this.axPOSPrinter)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.axPrintControl)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        #region Field

        private AxUFPOSPrintCtl.AxPOSPrinter axPOSPrinter;
        private AxPRINTCONTROLLib.AxPrintControl axPrintControl;


        #endregion
    }
}
