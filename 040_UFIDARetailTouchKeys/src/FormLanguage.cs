/*
 * Shows a borderless, topmost dialog for picking an input language from a list. The caller sets
 * LanguageList before showing the form. On Load, one KeyboardButton per language is added to a
 * scrolling flow panel, each tagged with its InputLanguage. Clicking a button stores that language
 * in Language, sets DialogResult to OK and closes the form, so the caller reads Language after
 * ShowDialog returns OK. Closing the form any other way leaves Language unchanged.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using UFIDA.Retail.NewComponents;
using UFIDA.Retail.HookEx;

#endregion

namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    /// 提供语言切换窗口的相关功能。
    /// </summary>
    public class FormLanguage : Form
    {
        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The check is needed because components is only ever initialized to null in this
            // class.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.palLanguage = new System.Windows.Forms.FlowLayoutPanel();
            this.SuspendLayout();
            // 
            // palLanguage
            // 
            this.palLanguage.AutoScroll = true;
            this.palLanguage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.palLanguage.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palLanguage.Location = new System.Drawing.Point(0, 0);
            this.palLanguage.Name = "palLanguage";
            this.palLanguage.Size = new System.Drawing.Size(412, 108);
            this.palLanguage.TabIndex = 0;
            // 
            // FormLanguage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.ClientSize = new System.Drawing.Size(412, 108);
            this.Controls.Add(this.palLanguage);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormLanguage";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "FormLanguage";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.FormLanguage_Load);
            this.ResumeLayout(false);

        }

        #endregion

        private FlowLayoutPanel palLanguage;

        private System.ComponentModel.IContainer components = null;

        private List<InputLanguage> languageList = null;

        private InputLanguage language = null;

        /// <summary>
        /// 类 FormLanguage 的实例构造函数，创建并初始化一个 FormLanguage 类的实例。
        /// </summary>
        public FormLanguage()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            this.InitializeComponent();

            // Runs after InitializeComponent so that the resource string replaces the designer's
            // Text.
            this.ApplyUIText();
        }

        /// <summary>
        /// 获取或设置语言列表。
        /// </summary>
        public List<InputLanguage> LanguageList
        {
            get
            {
                return languageList;
            }
            set
            {
                this.languageList = value;
            }
        }

        /// <summary>
        /// 获取或设置当前语言。
        /// </summary>
        public InputLanguage Language
        {
            get
            {
                return this.language;
            }
            set
            {
                this.language = value;
            }
        }

        /// <summary>
        /// 处理窗体加载事件。
        /// </summary>
        private void FormLanguage_Load(object sender, EventArgs e)
        {
            // Buttons are built only at Load, so a list set later is ignored. A null or empty list
            // leaves the panel blank.
            if (this.languageList != null && this.languageList.Count > 0)
            {
                KeyboardButton button;
                foreach(InputLanguage il in this.languageList)
                {
                    button = new KeyboardButton();
                    button.Text = il.LayoutName;
                    // The tag carries the InputLanguage so button_Click can recover it without a
                    // lookup.
                    button.Tag = il;
                    button.AutoSize = true;
                    button.Click += new EventHandler(button_Click);
                    this.palLanguage.Controls.Add(button);
                }
            }
        }

        /// <summary>
        /// 单击按钮时的处理。
        /// </summary>
        private void button_Click(object sender, EventArgs e)
        {
            // The casts rely on every button being built in FormLanguage_Load with an
            // InputLanguage tag.
            KeyboardButton button = (KeyboardButton)sender;
            this.language = (InputLanguage)button.Tag;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// 应用界面文本。
        /// </summary>
        private void ApplyUIText()
        {
            this.Text                      = UFIDA_Retail_TouchKeys.RES_STR_CONTROL_FormLanguage_Text;
        }
    }
}
