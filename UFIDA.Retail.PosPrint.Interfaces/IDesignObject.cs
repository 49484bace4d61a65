/*
 * Binds a layout element to its designer view. The object links to its element and to its parent
 * object, raises Selected and PostionChanged, and lets others raise the latter through
 * FirePostionChanged. It names the object the property window shows and redraws itself from the
 * element through DataBind.
 */
using System;

namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 模板设计器中显示一个布局元素（段、行）的设计对象
    /// </summary>
    public interface IDesignObject
    {
        /// <summary>设计对象的位置改变</summary>
        event EventHandler PostionChanged;

        /// <summary>设计对象被选中</summary>
        event EventHandler Selected;

        ILayoutElement LayoutElement { get; set; }

        IDesignObject ParentObject { get; set; }

        /// <summary>属性窗口中显示的对象</summary>
        IDesignObject SelectedObject { get; set; }

        void FirePostionChanged();

        /// <summary>按布局元素刷新显示</summary>
        void DataBind();
    }
}
