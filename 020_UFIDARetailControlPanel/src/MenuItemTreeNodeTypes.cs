/*
 * Node kinds stored in IMenuItemTreeNode.MenuItemType.
 */
namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 指示<see cref="IMenuItemTreeNode"/>节点类型。
    /// </summary>
    public enum MenuItemTreeNodeTypes
    {
        Root=0,
        Child = 1,
        Folder = 2,
    }
}
