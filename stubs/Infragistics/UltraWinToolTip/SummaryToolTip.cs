// Stand-in for Infragistics (Infragistics.Win.UltraWinToolTip): the tool tip the grid's summary
// line shows for the summary under the mouse. Written for the program's callers; not the
// vendor's code.
using System;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinToolTip
{
    internal sealed class SummaryToolTip : IDisposable
    {
        private readonly ToolTip _toolTip = new ToolTip();
        private readonly Control _owner;
        private string _shown;

        public SummaryToolTip(Control owner)
        {
            _owner = owner;
        }

        /// <summary>Shows the text over the owner, or hides the tip for null.</summary>
        public void Show(string text)
        {
            if (text == _shown)
            {
                return;
            }
            _shown = text;
            _toolTip.SetToolTip(_owner, text);
        }

        public void Dispose()
        {
            _toolTip.Dispose();
        }
    }
}
