/*
 * Wraps a borderless, watermarked text box and a picture box that fill the same area, with only
 * one of them visible at a time as chosen by SetState. Callers set text, picture, fonts, watermark
 * and password mode through small methods rather than reaching into the children. They subscribe
 * to three events that re-raise the text box's key, text-changed and validated events, the latter
 * two with this control as sender. Tab, Shift+Tab and Return are caught in ProcessCmdKey and sent
 * through the key event before the form can use them.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// The input of a login row: a text box with a watermark (operator, password, shift) or, in
    /// the PictureBox state, a picture in its place (the language row shows the language's flag).
    /// The text box's events are passed on with this control as the sender.
    /// </summary>
    public class TextInputBox : UserControl
    {
        private PictureBox rowNameLabel;
        private TextBoxWithWaterkmark rowNameTextBox;
        /// <summary>
        /// Starts as TextBox, matching the constructor, which hides the picture box.
        /// </summary>
        private TextInputBoxState state = TextInputBoxState.TextBox;

        public event RowNameTextBoxKeyDown OnRowNameTextBoxKeyDown;
        public event RowNameTextBoxTextChanged OnRowNameTextBoxTextChanged;
        public event RowNameTextBoxValidated OnRowNameTextBoxValidated;

        public TextInputBox()
        {
            this.rowNameLabel = new PictureBox();
            this.rowNameTextBox = new TextBoxWithWaterkmark();
            this.SuspendLayout();
            // Both children dock Fill; the hidden one takes no space, so the visible one covers
            // the whole control.
            this.rowNameLabel.Dock = DockStyle.Fill;
            this.rowNameLabel.SizeMode = PictureBoxSizeMode.CenterImage;
            this.rowNameLabel.Visible = false;
            this.rowNameTextBox.BorderStyle = BorderStyle.None;
            this.rowNameTextBox.Dock = DockStyle.Fill;
            this.rowNameTextBox.KeyDown += new KeyEventHandler(this.rowNameTextBox_KeyDown);
            this.rowNameTextBox.TextChanged += new EventHandler(this.rowNameTextBox_TextChanged);
            this.rowNameTextBox.Validated += new EventHandler(this.rowNameTextBox_Validated);
            this.Controls.Add(this.rowNameTextBox);
            this.Controls.Add(this.rowNameLabel);
            this.ResumeLayout(false);
        }

        /// <summary>The picture shown in the PictureBox state.</summary>
        public PictureBox RowNameLabel
        {
            get { return this.rowNameLabel; }
        }

        public TextBoxWithWaterkmark RowNameTextBox
        {
            get { return this.rowNameTextBox; }
        }

        public bool ReadOnly
        {
            get { return this.rowNameTextBox.ReadOnly; }
            set
            {
                this.rowNameTextBox.ReadOnly = value;
                // Re-applied after the change because a read-only text box would otherwise show
                // the system's read-only background instead of the row's colour.
                this.rowNameTextBox.BackColor = this.BackColor;
            }
        }

        public override Color BackColor
        {
            get { return base.BackColor; }
            set
            {
                base.BackColor = value;
                // Null until the constructor has created the children, so a colour set earlier
                // reaches only the control itself.
                if (this.rowNameTextBox != null)
                {
                    this.rowNameTextBox.BackColor = value;
                    this.rowNameLabel.BackColor = value;
                }
            }
        }

        public void SetState(TextInputBoxState newState)
        {
            this.state = newState;
            // The PictureBox state shows only the picture and the TextBox state only the text box;
            // SetFocus reads the same field to pick which child gets focus.
            this.rowNameLabel.Visible = newState == TextInputBoxState.PictureBox;
            this.rowNameTextBox.Visible = newState == TextInputBoxState.TextBox;
        }

        public string GetText()
        {
            return this.rowNameTextBox.Text;
        }

        public void SetText(string text)
        {
            this.rowNameTextBox.Text = text;
        }

        public Image GetImage()
        {
            return this.rowNameLabel.Image;
        }

        public void SetImage(Image image)
        {
            this.rowNameLabel.Image = image;
        }

        public void SetFocus()
        {
            if (this.state == TextInputBoxState.TextBox)
            {
                this.rowNameTextBox.Focus();
            }
            else
            {
                this.rowNameLabel.Focus();
            }
        }

        public void SetSelectAll()
        {
            this.rowNameTextBox.SelectAll();
        }

        public void SetFontColor(Color color)
        {
            this.rowNameTextBox.ForeColor = color;
        }

        /// <summary>
        /// The text takes the row's font; with a watermark the hint is drawn in the same family.
        /// </summary>
        public void SetFontAndWatermark(FontFamily fontFamily, bool hasWatermark)
        {
            // Only the family changes; size and style come from this control's own Font, and
            // without a watermark the hint font is cleared to null.
            this.rowNameTextBox.Font = new Font(fontFamily, this.Font.Size, this.Font.Style);
            this.rowNameTextBox.WatermarkFont = hasWatermark ? new Font(fontFamily, this.Font.Size, this.Font.Style) : null;
        }

        public void SetWatermarkText(string text)
        {
            this.rowNameTextBox.WatermarkContent = text;
            // Forces a repaint so the changed hint appears without waiting for another paint.
            this.rowNameTextBox.Invalidate();
        }

        public void SetPasswordChar()
        {
            this.rowNameTextBox.PasswordChar = '*';
        }

        /// <summary>
        /// Tab, Shift+Tab and Return move between the login rows or log in: they go to the row
        /// here, before the form's tab order or a drop-down row's own key handling takes them.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Acts only when someone listens. Returning true consumes the key, so neither the
            // form's tab order nor the text box's KeyDown sees it, and the listener is called
            // once; without a listener the keys take their normal path.
            if ((keyData == Keys.Tab || keyData == (Keys.Tab | Keys.Shift) || keyData == Keys.Return)
                && this.OnRowNameTextBoxKeyDown != null)
            {
                this.OnRowNameTextBoxKeyDown(keyData);
                return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        private void rowNameTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (this.OnRowNameTextBoxKeyDown != null)
            {
                // Passes only the key data, with no sender, unlike the two events below.
                this.OnRowNameTextBoxKeyDown(e.KeyData);
            }
        }

        private void rowNameTextBox_TextChanged(object sender, EventArgs e)
        {
            if (this.OnRowNameTextBoxTextChanged != null)
            {
                // Raised with this control as sender, not the inner text box, so handlers receive
                // the row control itself.
                this.OnRowNameTextBoxTextChanged(this, e);
            }
        }

        private void rowNameTextBox_Validated(object sender, EventArgs e)
        {
            if (this.OnRowNameTextBoxValidated != null)
            {
                this.OnRowNameTextBoxValidated(this, e);
            }
        }
    }
}
