/*
 * Delegate for handlers receiving a sender and LocateInputChangedEventArgs.
 */
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;


namespace UFIDA.Retail.Components
{
    public delegate void LocateInputChangedEventHandler(object sender, LocateInputChangedEventArgs e);
}
