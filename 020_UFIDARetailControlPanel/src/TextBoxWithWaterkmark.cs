/*
 * Paints placeholder text over the text box when it is empty and unfocused, drawing straight onto
 * the control after the base class has handled each window message.
 */
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.ControlPanel {
    public class TextBoxWithWaterkmark : TextBox {
        //私有属性
        private RowTypeState context;
        private Font watermarkFont;
        private string watermarkContent;

        public RowTypeState Context { get => context; set => context = value; }
        private Brush WatermarkBrush {
            get {
                // A new brush is made on every read, so the null test below never fails because of
                // this property.
                return new SolidBrush(EveryRowData.RowColor.TextWatermarkColor);
            }
        }
        public Font WatermarkFont { get => watermarkFont; set => watermarkFont = value; }
        public string WatermarkContent { get => watermarkContent; set => watermarkContent = value; }
        protected override void WndProc(ref Message m)    {
            base.WndProc(ref m);

            // Nothing is drawn until both WatermarkFont and WatermarkContent have been set.
            if (WatermarkBrush == null || WatermarkFont == null || WatermarkContent == null) {
                return;
            }

            const int WM_PAINT = 0x0F;
            const int WM_KILLFOCUS = 0x08;
            // Draws when focus is lost with empty text, or on a repaint while the box is empty and
            // unfocused; once the box has text or focus, it is not drawn.
            if ((m.Msg == WM_KILLFOCUS && string.IsNullOrEmpty(this.Text)) ||
                (m.Msg == WM_PAINT && string.IsNullOrEmpty(this.Text) && !this.Focused)) {
                Rectangle bounds = this.ClientRectangle;

                using (Graphics g = this.CreateGraphics()) {
                    g.DrawString(WatermarkContent, WatermarkFont, WatermarkBrush, bounds);
                }
            }
        }

        public void SetToolTip()
        {

        }
    }
}
