/*
 * Holds the keyboard form's width and height, plus a numeric-form width, as settable statics.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.TouchKeys
{
    public partial class UFormKeyboard : Form
    {
        public static int FORM_WIDTH = 594;
        public static int FORM_HEIGHT = 184;
        public static int NUM_FORM_WIDTH = 337;
    }
}
