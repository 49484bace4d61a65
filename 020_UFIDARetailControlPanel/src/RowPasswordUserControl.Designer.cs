using System.Windows.Forms;
using UFIDA.Retail.ControlPanel.Properties;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.ControlPanel {
    partial class RowPasswordUserControl {
        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RowPasswordUserControl));
            this.UpdatePasswordButton = new UFIDA.Retail.Components.UButton();
            ((System.ComponentModel.ISupportInitialize)(this.RowLogo)).BeginInit();
            this.SuspendLayout();
            // 
            // RowLogo
            // 
            this.RowLogo.Image = global::UFIDA.Retail.ControlPanel.Properties.Resources.password;
            // 
            // UpdatePasswordButton
            // 
            this.UpdatePasswordButton.AutoSizeWithBackgroudImage = false;
            this.UpdatePasswordButton.BackColor = System.Drawing.Color.Transparent;
            this.UpdatePasswordButton.BorderColor = System.Drawing.Color.Transparent;
            this.UpdatePasswordButton.BorderSize = 1;
            this.UpdatePasswordButton.DialogResult = System.Windows.Forms.DialogResult.None;
            this.UpdatePasswordButton.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.UpdatePasswordButton.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(116)))), ((int)(((byte)(119)))), ((int)(((byte)(121)))));
            this.UpdatePasswordButton.GroupName = "";
            this.UpdatePasswordButton.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.UpdatePasswordButton.HightLightBackgroundImage = null;
            this.UpdatePasswordButton.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.UpdatePasswordButton.HightLightFont = new System.Drawing.Font("微软雅黑", 9F);
            this.UpdatePasswordButton.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(116)))), ((int)(((byte)(119)))), ((int)(((byte)(121)))));
            this.UpdatePasswordButton.Image = null;
            this.UpdatePasswordButton.IsHightLight = false;
            this.UpdatePasswordButton.IsLinearGradientBack = false;
            this.UpdatePasswordButton.IsRoundCorner = false;
            this.UpdatePasswordButton.LinearGradientFrontColor = System.Drawing.Color.White;
            this.UpdatePasswordButton.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.UpdatePasswordButton.LinearGradientScale = 1F;
            this.UpdatePasswordButton.Location = new System.Drawing.Point(249, 6);
            this.UpdatePasswordButton.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.UpdatePasswordButton.MouseDownBackgroundImage = ((System.Drawing.Image)(resources.GetObject("UpdatePasswordButton.MouseDownBackgroundImage")));
            this.UpdatePasswordButton.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F);
            this.UpdatePasswordButton.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(116)))), ((int)(((byte)(119)))), ((int)(((byte)(121)))));
            this.UpdatePasswordButton.MouseEnterBackgroundImage = ((System.Drawing.Image)(resources.GetObject("UpdatePasswordButton.MouseEnterBackgroundImage")));
            this.UpdatePasswordButton.Name = "UpdatePasswordButton";
            this.UpdatePasswordButton.Size = new System.Drawing.Size(58, 22);
            this.UpdatePasswordButton.TabIndex = 4;
            this.UpdatePasswordButton.TabStop = false;
            this.UpdatePasswordButton.TextImagePadding = 0;
            this.UpdatePasswordButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.UpdatePasswordButton.Title = "";
            this.UpdatePasswordButton.ToolTips = "";
            this.UpdatePasswordButton.VKCode = ((short)(0));
            // 
            // RowPasswordUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.UpdatePasswordButton);
            this.Name = "RowPasswordUserControl";
            this.Controls.SetChildIndex(this.RowLogo, 0);
            this.Controls.SetChildIndex(this.RowName, 0);
            this.Controls.SetChildIndex(this.UpdatePasswordButton, 0);
            ((System.ComponentModel.ISupportInitialize)(this.RowLogo)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        private UButton UpdatePasswordButton;






    }
}
