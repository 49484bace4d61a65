namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 菜单元素接口
    /// </summary>
    public interface IMenuItemTreeNode
    {
        /// <summary>
        /// 获取或设置菜单项采用何种外观显示。
        /// </summary>
        ///<returns>
        ///菜单项如何显示自身之一, <see cref="MenuItemTreeNodeTypes"/>类型。
        ///</returns>
        MenuItemTreeNodeTypes MenuItemType { get; set; }
        /// <summary>
        /// The item behind this menu node; the interface does not fix its type.
        /// </summary>
        object DataItem { get; set; }
    }
}
