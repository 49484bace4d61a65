using System;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.ControlPanel;

namespace UFIDA.Retail.ControlPanel
{
    partial class LoginPage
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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LoginPage));
            this.Help = new System.Windows.Forms.PictureBox();
            this.CloseForm = new System.Windows.Forms.PictureBox();
            this.LoginButton = new System.Windows.Forms.Button();
            this.CopyRight = new System.Windows.Forms.Label();
            this.MainBackgorundImage = new System.Windows.Forms.PictureBox();
            this.RowPassword = new UFIDA.Retail.ControlPanel.RowPasswordUserControl();
            this.RowOperator = new UFIDA.Retail.ControlPanel.RowOperatorUserControl();
            this.RowLanguage = new UFIDA.Retail.ControlPanel.RowLanguageUserControl();
            this.RowSquad = new UFIDA.Retail.ControlPanel.RowSquadControl();
            ((System.ComponentModel.ISupportInitialize)(this.Help)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.CloseForm)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.MainBackgorundImage)).BeginInit();
            this.SuspendLayout();
            // 
            // Help
            // 
            this.Help.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Help.BackColor = System.Drawing.Color.Transparent;
            this.Help.Image = ((System.Drawing.Image)(resources.GetObject("Help.Image")));
            this.Help.Location = new System.Drawing.Point(446, 8);
            this.Help.Name = "Help";
            this.Help.Size = new System.Drawing.Size(26, 26);
            this.Help.TabIndex = 4;
            this.Help.TabStop = false;
            this.Help.Visible = false;
            this.Help.Click += new System.EventHandler(this.Help_Click);
            // 
            // CloseForm
            // 
            this.CloseForm.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.CloseForm.BackColor = System.Drawing.Color.Transparent;
            this.CloseForm.Image = ((System.Drawing.Image)(resources.GetObject("CloseForm.Image")));
            this.CloseForm.Location = new System.Drawing.Point(473, 8);
            this.CloseForm.Name = "CloseForm";
            this.CloseForm.Size = new System.Drawing.Size(26, 26);
            this.CloseForm.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.CloseForm.TabIndex = 3;
            this.CloseForm.TabStop = false;
            this.CloseForm.Click += new System.EventHandler(this.CloseForm_Click);
            // 
            // LoginButton
            // 
            this.LoginButton.BackColor = System.Drawing.Color.Transparent;
            this.LoginButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.LoginButton.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(26)))), ((int)(((byte)(26)))), ((int)(((byte)(26)))));
            this.LoginButton.Image = global::UFIDA.Retail.ControlPanel.Properties.Resources.login_btn;
            this.LoginButton.Location = new System.Drawing.Point(179, 375);
            this.LoginButton.Name = "LoginButton";
            this.LoginButton.Size = new System.Drawing.Size(162, 52);
            this.LoginButton.TabIndex = 6;
            this.LoginButton.TabStop = false;
            this.LoginButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.LoginButton.UseVisualStyleBackColor = false;
            // 
            // CopyRight
            // 
            this.CopyRight.BackColor = System.Drawing.Color.Transparent;
            this.CopyRight.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(179)))), ((int)(((byte)(179)))), ((int)(((byte)(179)))));
            this.CopyRight.Location = new System.Drawing.Point(47, 457);
            this.CopyRight.Name = "CopyRight";
            this.CopyRight.Size = new System.Drawing.Size(440, 14);
            this.CopyRight.TabIndex = 2;
            this.CopyRight.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // MainBackgorundImage
            // 
            this.MainBackgorundImage.Image = global::UFIDA.Retail.ControlPanel.Properties.Resources.loginBack;
            this.MainBackgorundImage.Location = new System.Drawing.Point(0, 0);
            this.MainBackgorundImage.Name = "MainBackgorundImage";
            this.MainBackgorundImage.Size = new System.Drawing.Size(521, 496);
            this.MainBackgorundImage.TabIndex = 7;
            this.MainBackgorundImage.TabStop = false;
            // 
            // RowPassword
            // 
            this.RowPassword.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.RowPassword.BackColor = System.Drawing.Color.White;
            this.RowPassword.DockStopStyle = UFIDA.Retail.ControlPanel.RowDockStopStyle.Middle;
            this.RowPassword.Language = UFIDA.Retail.ControlPanel.LanguageType.None;
            this.RowPassword.Location = new System.Drawing.Point(84, 249);
            this.RowPassword.Margin = new System.Windows.Forms.Padding(4);
            this.RowPassword.Modified = false;
            this.RowPassword.MouseInOutState = UFIDA.Retail.ControlPanel.RowMouseInOutState.None;
            this.RowPassword.Name = "RowPassword";
            this.RowPassword.ReadOnly = false;
            this.RowPassword.Size = new System.Drawing.Size(352, 36);
            this.RowPassword.State = UFIDA.Retail.ControlPanel.RowTypeState.None;
            this.RowPassword.TabIndex = 3;
            this.RowPassword.TabStop = false;
            // 
            // RowOperator
            // 
            this.RowOperator.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.RowOperator.BackColor = System.Drawing.Color.White;
            this.RowOperator.DataSources = null;
            this.RowOperator.DockStopStyle = UFIDA.Retail.ControlPanel.RowDockStopStyle.Middle;
            this.RowOperator.IsRememberMe = true;
            this.RowOperator.Language = UFIDA.Retail.ControlPanel.LanguageType.None;
            this.RowOperator.Location = new System.Drawing.Point(84, 214);
            this.RowOperator.Margin = new System.Windows.Forms.Padding(4);
            this.RowOperator.Modified = false;
            this.RowOperator.MouseInOutState = UFIDA.Retail.ControlPanel.RowMouseInOutState.None;
            this.RowOperator.Name = "RowOperator";
            this.RowOperator.ReadOnly = true;
            this.RowOperator.Size = new System.Drawing.Size(352, 36);
            this.RowOperator.State = UFIDA.Retail.ControlPanel.RowTypeState.None;
            this.RowOperator.TabIndex = 2;
            this.RowOperator.TabStop = false;
            // 
            // RowLanguage
            // 
            this.RowLanguage.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.RowLanguage.BackColor = System.Drawing.Color.White;
            this.RowLanguage.DataSources = null;
            this.RowLanguage.DockStopStyle = UFIDA.Retail.ControlPanel.RowDockStopStyle.Middle;
            this.RowLanguage.Enabled = false;
            this.RowLanguage.Language = UFIDA.Retail.ControlPanel.LanguageType.None;
            this.RowLanguage.Location = new System.Drawing.Point(84, 284);
            this.RowLanguage.Margin = new System.Windows.Forms.Padding(4);
            this.RowLanguage.MouseInOutState = UFIDA.Retail.ControlPanel.RowMouseInOutState.None;
            this.RowLanguage.Name = "RowLanguage";
            this.RowLanguage.ReadOnly = false;
            this.RowLanguage.Size = new System.Drawing.Size(352, 36);
            this.RowLanguage.State = UFIDA.Retail.ControlPanel.RowTypeState.None;
            this.RowLanguage.TabIndex = 4;
            this.RowLanguage.TabStop = false;
            // 
            // RowSquad
            // 
            this.RowSquad.BackColor = System.Drawing.Color.White;
            this.RowSquad.DataSources = null;
            this.RowSquad.DockStopStyle = UFIDA.Retail.ControlPanel.RowDockStopStyle.Middle;
            this.RowSquad.Language = UFIDA.Retail.ControlPanel.LanguageType.None;
            this.RowSquad.Location = new System.Drawing.Point(84, 178);
            this.RowSquad.MouseInOutState = UFIDA.Retail.ControlPanel.RowMouseInOutState.None;
            this.RowSquad.Name = "RowSquad";
            this.RowSquad.ReadOnly = true;
            this.RowSquad.Size = new System.Drawing.Size(352, 36);
            this.RowSquad.State = UFIDA.Retail.ControlPanel.RowTypeState.None;
            this.RowSquad.TabIndex = 0;
            this.RowSquad.TabStop = false;
            // 
            // LoginPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
            this.ClientSize = new System.Drawing.Size(521, 496);
            this.Controls.Add(this.RowPassword);
            this.Controls.Add(this.RowOperator);
            this.Controls.Add(this.RowLanguage);
            this.Controls.Add(this.RowSquad);
            this.Controls.Add(this.CopyRight);
            this.Controls.Add(this.CloseForm);
            this.Controls.Add(this.Help);
            this.Controls.Add(this.LoginButton);
            this.Controls.Add(this.MainBackgorundImage);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;
            this.Name = "LoginPage";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "系统登录";
            this.Load += new System.EventHandler(this.LoginForm_Load);
            this.Activated += new System.EventHandler(this.LoginPage_Activated);
            ((System.ComponentModel.ISupportInitialize)(this.Help)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.CloseForm)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.MainBackgorundImage)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private PictureBox Help;
        private PictureBox CloseForm;
        private Button LoginButton;
        private Label CopyRight;
        private RowSquadControl RowSquad;
        private RowLanguageUserControl RowLanguage;
        private RowOperatorUserControl RowOperator;
        private RowPasswordUserControl RowPassword;
        private PictureBox MainBackgorundImage;
    }
}
