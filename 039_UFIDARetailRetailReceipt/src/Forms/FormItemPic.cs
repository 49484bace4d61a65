/*
 * Borderless form whose only content is a Gainsboro PictureBox filling the client area. Callers
 * reach that control through ItemPic to set or read the picture.
 */
namespace UFIDA.Retail.RetailReceipt.Forms
{
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    public class FormItemPic : Form
    {
        private IContainer components;
        private PictureBox picItem;

        public FormItemPic()
        {
            this.InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.picItem = new PictureBox();
            ((ISupportInitialize)this.picItem).BeginInit();
            base.SuspendLayout();
            this.picItem.BackColor = Color.Gainsboro;
            this.picItem.Dock = DockStyle.Fill;
            this.picItem.Location = new Point(0, 0);
            this.picItem.Name = "picItem";
            this.picItem.Size = new Size(0x69, 0x7b);
            this.picItem.TabIndex = 1;
            this.picItem.TabStop = false;
            this.AutoScaleDimensions = new SizeF(6f, 12f);
            this.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x69, 0x7b);
            base.Controls.Add(this.picItem);
            base.FormBorderStyle = FormBorderStyle.None;
            base.Name = "FormItemPic";
            this.Text = "FormItemPic";
            base.TransparencyKey = Color.Transparent;
            ((ISupportInitialize)this.picItem).EndInit();
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Returns the docked control itself, so a picture set through it shows on the form at
        /// once.
        /// </summary>
        public PictureBox ItemPic
        {
            get
            {
                return this.picItem;
            }
        }
    }
}
