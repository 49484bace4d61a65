/*
 * Builds the payment form from its designer layout; the bottom panel's paint hook does nothing.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    public partial class Form1 : UFIDA.Retail.Components.UFormBase
    {
        public Form1()
        {
            InitializeComponent();
        }

        /// <summary>
        /// InitializeComponent attaches this to BottomPanel.Paint, so removing it breaks that
        /// wiring.
        /// </summary>
        private void BottomPanel_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
        }
    }
}
