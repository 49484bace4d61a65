/*
 * Delegate types for row events: clicks carrying a tag, key presses, button clicks, and text box
 * change, validation and wheel events. RowNameTextBoxKeyDown and ValueChanged pass no sender,
 * unlike the others.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace UFIDA.Retail.ControlPanel
{
    public delegate void MouseClickInRow(object sender, object tag);
    public delegate void RowBaseNameTextBoxKeyDown(object sender, Keys keyData);
    public delegate void RowButtonMouseCLick(Object sender, System.Windows.Forms.MouseEventArgs e);
    public delegate void RowNameTextBoxTextChanged(object sender, EventArgs e);
    public delegate void RowNameTextBoxValidated(object sender, EventArgs e);
    public delegate void RowNameTextBoxValidating(object sender, CancelEventArgs e);
    public delegate void RowNameTextBoxMouseWheel(object sender, MouseEventArgs e);
    public delegate void RowNameTextBoxKeyDown(Keys keyData);
    public delegate void ValueChanged();
}
