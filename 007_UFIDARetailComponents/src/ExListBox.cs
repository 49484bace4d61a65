/*
 * Shows a borderless ListBox inside two nested panels so that the outer panel's background shows
 * as a one-pixel border around the list. The outer panel fills the control, and the inner panel
 * sits at (1,1). The inner panel is kept two pixels smaller than the outer panel in each
 * dimension, both in the constructor and whenever the outer panel changes size. BorderColor reads
 * and writes the outer panel's color, and BackColor the inner panel's.
 */
using System;
using System.Drawing;

namespace UFIDA.Retail.Components
{
    public class ExListBox : System.Windows.Forms.UserControl
    {
        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.Panel panel;
        private System.Windows.Forms.Panel innerPanel;
        private System.Windows.Forms.ListBox listBox;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }

        public System.Windows.Forms.ListBox ListBox
        {
            get { return listBox; }
            set { listBox = value; }
        }

        public System.Drawing.Color BorderColor
        {
            get { return panel.BackColor; }
            set { panel.BackColor = value; }
        }

        /// <summary>
        /// Hides Control.BackColor rather than overriding it, so code that holds this control as a
        /// base Control type and sets BackColor colors the control itself, not the inner panel.
        /// </summary>
        public new System.Drawing.Color BackColor
        {
            get { return innerPanel.BackColor; }
            set { innerPanel.BackColor = value; }
        }

        public ExListBox()
        {
            this.InitializeComponent();
            panel = new System.Windows.Forms.Panel();
            panel.Dock = System.Windows.Forms.DockStyle.Fill;
            panel.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.Controls.Add(panel);

            innerPanel = new System.Windows.Forms.Panel();
            // A one-pixel offset plus a width and height two pixels smaller leaves one pixel of
            // the outer panel visible on every edge; for example, an outer panel of 100x50 gives
            // an inner panel of 98x48 at (1,1).
            innerPanel.Location = new System.Drawing.Point(1, 1);
            innerPanel.Size = new System.Drawing.Size(0, 0);
            // Sizes of 2 or less leave the inner panel at 0x0 instead of setting it to zero or a
            // negative size.
            if (panel.Width > 2)
            {
                innerPanel.Width = panel.Width - 2;
            }
            if (panel.Height > 2)
            {
                innerPanel.Height = panel.Height - 2;
            }
            innerPanel.BorderStyle = System.Windows.Forms.BorderStyle.None;
            innerPanel.BackColor = Color.White;
            panel.Controls.Add(innerPanel);

            listBox = new System.Windows.Forms.ListBox();
            listBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            listBox.Dock = System.Windows.Forms.DockStyle.Fill;
            innerPanel.Controls.Add(listBox);

            // Docking resizes the outer panel along with the control, and this handler makes the
            // inner panel follow.
            panel.SizeChanged += new System.EventHandler(panel_SizeChanged);
        }

        private void panel_SizeChanged(object sender, System.EventArgs e)
        {
            if (panel.Width > 2)
            {
                innerPanel.Width = panel.Width - 2;
            }
            if (panel.Height > 2)
            {
                innerPanel.Height = panel.Height - 2;
            }
        }
    }
}
