/*
 * Lists the animation styles for opening and closing a form. Each enum has None at zero, then four
 * slide directions, a Develop or Constriction effect, and a fade, numbered 0 to 6 in matching
 * order.
 */
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;
using UFIDA.U8.Portal.Controls;
using Win32 = UFIDA.Retail.Components.Win32;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Components
{
    public enum FormOpenAnimator
    {
        None = 0,
        LeftToRightOpen = 1,
        RightToLeftOpen = 2,
        UpToDownOpen = 3,
        DownToUpOpen = 4,
        DevelopOpen = 5,
        FadeOpen = 6,
    }

    public enum FormCloseAnimator
    {
        None = 0,
        LeftToRightClose = 1,
        RightToLeftClose = 2,
        UpToDownClose = 3,
        DownToUpClose = 4,
        ConstrictionClose = 5,
        FadeClose = 6,
    }
}
