/*
 * A TabControl whose tab strip can be collapsed and brought back. Setting HideTabs to true saves
 * the current ItemSize and shrinks the tabs to fixed 0×1 flat buttons. Setting it to false
 * restores the normal appearance and the saved size.
 */
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.DualView.Controls
{
    /// <summary>
    /// 可隐藏页签的 TabControl：顾客看到的双屏不显示页签，设计模式下显示。
    /// </summary>
    public class CustomerTabControl : TabControl
    {
        private bool hideTabs;
        private Size shownItemSize;

        public bool HideTabs
        {
            get { return hideTabs; }
            set
            {
                // Returning early on an unchanged value stops a second true from overwriting the
                // saved size with the collapsed 0×1 size.
                if (hideTabs == value)
                {
                    return;
                }
                hideTabs = value;
                if (value)
                {
                    shownItemSize = ItemSize;
                    Appearance = TabAppearance.FlatButtons;
                    SizeMode = TabSizeMode.Fixed;
                    ItemSize = new Size(0, 1);
                }
                else
                {
                    Appearance = TabAppearance.Normal;
                    SizeMode = TabSizeMode.Normal;
                    ItemSize = shownItemSize;
                }
            }
        }
    }
}
