/*
 * A touch number pad that edits whatever control parentControl points to; with no target set, its
 * keys do nothing. Each key's Text is both its caption and the character it types, so btnKey_Click
 * branches on that text.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.SecondDevelop.Controls
{
    /// <summary>
    /// The number keys beside a quantity or price box: types into parentControl, replacing the
    /// selected text of a text box; backspace and clear.
    /// </summary>
    public class UCKeyBoardQ : UserControl
    {
        /// <summary>
        /// 按钮键盘输入写入的文本框
        /// </summary>
        public Control parentControl;

        public UCKeyBoardQ()
        {
            string[] keys = { "7", "8", "9", "4", "5", "6", "1", "2", "3", "0", ".", "←", "C" };
            SuspendLayout();
            for (int i = 0; i < keys.Length; i++)
            {
                Button btn = new Button();
                btn.Text = keys[i];
                // Three keys per row: key i goes to column i%3 and row i/3. So "0" (i=9) starts
                // the fourth row, and "C" (i=12) sits alone at the left of the fifth.
                btn.Location = new Point(2 + (i % 3) * 55, 2 + (i / 3) * 36);
                btn.Size = new Size(52, 33);
                btn.TabStop = false;
                btn.Click += new EventHandler(btnKey_Click);
                Controls.Add(btn);
            }
            Name = "UCKeyBoardQ";
            Size = new Size(168, 181);
            ResumeLayout(false);
        }

        private void btnKey_Click(object sender, EventArgs e)
        {
            if (parentControl == null)
            {
                return;
            }
            string key = ((Button)sender).Text;
            // Selection handling applies only when the target is a TextBoxBase; any other control
            // is edited through its Text.
            TextBoxBase textBox = parentControl as TextBoxBase;
            if (key == "C")
            {
                parentControl.Text = string.Empty;
            }
            else if (key == "←")
            {
                // Backspace removes the selection if there is one; otherwise it removes the last
                // character of the text, wherever the caret is.
                if (textBox != null && textBox.SelectionLength > 0)
                {
                    textBox.SelectedText = string.Empty;
                }
                else if (parentControl.Text.Length > 0)
                {
                    parentControl.Text = parentControl.Text.Substring(0, parentControl.Text.Length - 1);
                }
            }
            else if (textBox != null && textBox.SelectionLength > 0)
            {
                textBox.SelectedText = key;
            }
            else
            {
                // With no selection, keys append at the end of the text, not at the caret.
                parentControl.Text += key;
            }
        }
    }
}
