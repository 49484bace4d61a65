/*
 * Contract for one node of the receipt layout tree. Parent and Children link the nodes, and
 * GetLayoutElement finds a node by name. The Insert, Move and Remove members reorder the tree and
 * report their outcome as bool, and Removed announces a removal. FillData takes values from a
 * parse context, GetImage and GetPrintText give the node's printed output, and Copy yields another
 * node.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 小票布局元素：布局树中的一个节点（报表、段、行、文本、线、图片、条码、二维码）
    /// </summary>
    public interface ILayoutElement
    {
        event EventHandler Removed;

        string Name { get; set; }

        ILayoutElement Parent { get; set; }

        List<ILayoutElement> Children { get; set; }

        bool IsLastElement { get; set; }

        /// <summary>按数据上下文填充元素的值</summary>
        void FillData(IValueParseContext context);

        Image GetImage();

        string GetPrintText();

        ILayoutElement Copy();

        ILayoutElement GetLayoutElement(string name);

        void Insert(int insertIndex, ILayoutElement newLayoutElement);

        void InsertBefore(ILayoutElement newLayoutElement);

        bool MoveBefore(ILayoutElement layoutElement);

        bool MoveFirst();

        bool MovePrevious();

        bool MoveNext();

        bool MoveLast();

        bool Remove();
    }
}
