/*
 * Simple menu list entry with a public name and a display title field.
 */
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Management.Menu
{
    /// <summary>
    /// 菜单列表项
    /// </summary>
    public class MenuItemNode
    {
        public MenuItemNode()
        { ;}
        public string Name;
        public string Title;
    }
}
