namespace UFIDA.Retail.ControlPanel
{
    partial class RowDropDownUserControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.RowButton = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.RowLogo)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.RowButton)).BeginInit();
            this.SuspendLayout();
            // 
            // RowButton
            // 
            this.RowButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.RowButton.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(250)))), ((int)(((byte)(252)))), ((int)(((byte)(254)))));
            this.RowButton.Image = global::UFIDA.Retail.ControlPanel.Properties.Resources.RowButton;
            this.RowButton.Location = new System.Drawing.Point(321, 9);
            this.RowButton.Name = "RowButton";
            this.RowButton.Size = new System.Drawing.Size(16, 16);
            this.RowButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.RowButton.TabIndex = 2;
            this.RowButton.TabStop = false;
            // 
            // RowDropDownUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.RowButton);
            this.Name = "RowDropDownUserControl";
            this.Controls.SetChildIndex(this.RowLogo, 0);
            this.Controls.SetChildIndex(this.RowButton, 0);
            this.Controls.SetChildIndex(this.RowName, 0);
            ((System.ComponentModel.ISupportInitialize)(this.RowLogo)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.RowButton)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.PictureBox RowButton;


    }
}
