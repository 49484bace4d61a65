/*
 * A tree node built on the DotNetMagic Node control that also carries a menu item kind and an
 * attached data object, exposed through IMenuItemTreeNode.
 */
using System.Windows.Forms;
using Crownwood.DotNetMagic.Controls;
using UFIDA.U8.Portal.Common;
using UFIDA.U8.Portal.UControls;

namespace UFIDA.Retail.ControlPanel
{
    public class MenuItemTreeNode:Node,IMenuItemTreeNode
    {
        private object _dataitem;
        private MenuItemTreeNodeTypes _MenuItemType;

        #region 构造函数
        /// <summary>
        /// Title is passed to the base Node constructor. DataItem starts null and is only set later
        /// through its property.
        /// </summary>
        public MenuItemTreeNode(MenuItemTreeNodeTypes ItemType, string Title)
            : base(Title)
        {
            _MenuItemType = ItemType;
            _dataitem = null;

            switch (_MenuItemType)
            { 
                case MenuItemTreeNodeTypes.Root:
                    break;
                
            }
        }

        #endregion

 
        #region IMenuItemTreeNode 成员

        public MenuItemTreeNodeTypes MenuItemType
        {
            get
            {
                return _MenuItemType;
            }
            set
            {
                _MenuItemType = value;
            }
        }

        /// <summary>
        /// Holds any object with no type check, so code reading it must cast it itself.
        /// </summary>
        public object DataItem
        {
            get
            {
                return _dataitem;
            }
            set
            {
                _dataitem = value;
            }
        }

        #endregion
    }
}
