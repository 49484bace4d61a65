/*
 * Delegates for combo box drop-down, row click and row wheel events, each passing a sender and an
 * object.
 */
namespace UFIDA.Retail.ControlPanel
{
    public delegate void ComboBoxDropDown(object sender, object tag);
    public delegate void ComboBoxRowsMouseClick(object sender, object item);
    public delegate void ComboBoxRowsMouseWheel(object sender, object item);
}
