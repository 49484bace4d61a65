/*
 * Event arguments that hand a DetailCommand from the sender to its handlers. The command is fixed
 * when the object is built and is read back through CurrentCommand.
 */
using System;
using System.Drawing.Design;
using System.Windows.Forms;

using Infragistics.Win;

namespace UFIDA.Retail.Components
{
    public class DetailCommandEventArgs : EventArgs
    {
        DetailCommand _cmd = DetailCommand.Undefined;
        public DetailCommandEventArgs(DetailCommand CurrentCommand, object e)
        {
            _cmd = CurrentCommand;
        }

        public DetailCommand CurrentCommand { get { return _cmd; } }
    }
}
