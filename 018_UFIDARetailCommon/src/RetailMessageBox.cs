using System.Windows.Forms;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// The program's message boxes: each kind of message with its icon and buttons, under the
    /// program's caption.
    /// </summary>
    public static class RetailMessageBox
    {
        private static string Caption
        {
            get { return UFIDA_Retail_Common.RES_STR_INFO_0010; }
        }

        public static DialogResult Show(string text)
        {
            return MessageBox.Show(text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            return MessageBox.Show(text, caption, buttons, icon);
        }

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton)
        {
            return MessageBox.Show(text, caption, buttons, icon, defaultButton);
        }

        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton)
        {
            return MessageBox.Show(owner, text, caption, buttons, icon, defaultButton);
        }

        public static DialogResult ShowInformation(string text)
        {
            return ShowInformation(null, text);
        }

        public static DialogResult ShowInformation(IWin32Window owner, string text)
        {
            return MessageBox.Show(owner, text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        public static DialogResult ShowWarning(string text)
        {
            return ShowWarning(null, text);
        }

        public static DialogResult ShowWarning(IWin32Window owner, string text)
        {
            return MessageBox.Show(owner, text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        public static DialogResult ShowWarningOld(string text)
        {
            return MessageBox.Show(text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        public static DialogResult ShowExclamation(string text)
        {
            return ShowExclamation(null, text);
        }

        public static DialogResult ShowExclamation(IWin32Window owner, string text)
        {
            return MessageBox.Show(owner, text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }

        public static DialogResult ShowError(string text)
        {
            return ShowError(null, text);
        }

        public static DialogResult ShowError(IWin32Window owner, string text)
        {
            return MessageBox.Show(owner, text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public static DialogResult ShowException(string text)
        {
            return MessageBox.Show(text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>Yes/No, Yes by default.</summary>
        public static DialogResult ShowQuestion(string text)
        {
            return ShowQuestion(null, text, MessageBoxDefaultButton.Button1);
        }

        public static DialogResult ShowQuestion(string text, MessageBoxDefaultButton defaultButton)
        {
            return ShowQuestion(null, text, defaultButton);
        }

        public static DialogResult ShowQuestion(IWin32Window owner, string text)
        {
            return ShowQuestion(owner, text, MessageBoxDefaultButton.Button1);
        }

        public static DialogResult ShowQuestion(IWin32Window owner, string text, MessageBoxDefaultButton defaultButton)
        {
            return MessageBox.Show(owner, text, Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, defaultButton);
        }

        /// <summary>OK/Cancel.</summary>
        public static DialogResult ShowConfirm(string text)
        {
            return MessageBox.Show(text, Caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
        }
    }
}
