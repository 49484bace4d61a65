/*
 * Enums for whether the pointer entered or left a row, and for input box kinds.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    public enum RowMouseInOutState
    {
        None,
        // 进入
        In,
        // 离开
        Out
    }
    public enum TextInputBoxState
    {
        PictureBox=1,
        TextBox
    }
}
