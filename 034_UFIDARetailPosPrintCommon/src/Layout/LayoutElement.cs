/*
 * Defines the base of the receipt layout tree. Each element holds a parent link, a child list, and
 * common appearance properties. It reads and writes itself as an XML node, and it reorders itself
 * among its parent's children. It raises Removed when it leaves its parent and ChildInserted when
 * it gains a child. Rendering, print text and data filling go to builder and filler objects that
 * each subclass supplies through the three abstract factory methods. Copy combines ToXmlNode with
 * LayoutElementFactory to clone an element.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using UFIDA.Retail.PosPrint.Interfaces;
using System.ComponentModel;
using UFIDA.Retail.PosPrint.Utility;
using System.Xml;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public abstract class LayoutElement : ILayoutElement
    {
        protected LayoutElement()
        {
        }

        /// <summary>
        /// Raised by Remove after the element has been taken out of its parent's child list.
        /// </summary>
        public event EventHandler Removed;

        private string name;
        [UDisplayName("RES_STR_INFO_0029", "名称")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        private bool isLastElement;

        public bool IsLastElement
        {
            get { return isLastElement; }
            set { isLastElement = value; }
        }

        /// <summary>
        /// parent
        /// </summary>
        private ILayoutElement parent;

        /// <summary>
        /// parent
        /// </summary>
        [Browsable(false)]
        public ILayoutElement Parent
        {
            get { return parent; }
            set { parent = value; }
        }

        /// <summary>
        /// children
        /// </summary>
        private List<ILayoutElement> children;

        /// <summary>
        /// children
        /// </summary>
        [Browsable(false)]
        public virtual List<ILayoutElement> Children
        {
            get { return children; }
            set { children = value; }
        }

        /// <summary>
        /// backcolor
        /// </summary>
        private Color backColor = Color.White;
        [UDisplayName("RES_STR_INFO_0030", "背景色")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public Color BackColor
        {
            get { return backColor; }
            set { backColor = value; }
        }

        /// <summary>
        /// New elements start at the text element's default size, whatever their subclass.
        /// </summary>
        private int width = ApplicationConstants.DefaultTextLayoutElementWidth;
        [UCategory("RES_STR_INFO_0027", "外观")]
        [UDisplayName("RES_STR_INFO_0031", "宽度")]
        public int Width
        {
            get { return width; }
            set { width = value; }
        }
        private int height = ApplicationConstants.DefaultTextLayoutElementHeight;
        [UDisplayName("RES_STR_INFO_0032", "高度")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public int Height
        {
            get { return height; }
            set { height = value; }
        }

        /// <summary>
        /// A null node leaves every property unchanged. BackColor is only replaced when the
        /// attribute is present and non-empty, so a missing attribute keeps the current colour.
        /// </summary>
        public virtual void FromXmlNode(XmlNode xnLayoutElement)
        {
            if (xnLayoutElement == null)
            {
                return;
            }

            // An element with no Name attribute gets an empty name, not null.
            Name = XmlHelper.GetAttributeValue(xnLayoutElement, "Name", string.Empty);

            string backColor = XmlHelper.GetAttributeValue(xnLayoutElement, "BackColor", string.Empty);
            if (!string.IsNullOrEmpty(backColor))
            {
                BackColor = ColorHelper.ConvertFromString(backColor);
            }
        }

        /// <summary>
        /// Builds the common part of the node, which subclasses extend with their own attributes.
        /// The document is used only to create nodes; the returned node is not appended to it.
        /// </summary>
        public virtual XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            if (xdTemplate == null)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0003);
            }

            // The element name comes from the type name: "TextLayoutElement" gives "Text". A type
            // whose name lacks "LayoutElement" gets -1 from IndexOf, and Substring then throws.
            string layoutElementName = GetType().Name;
            string xmlNodeName = layoutElementName.Substring(0, layoutElementName.IndexOf("LayoutElement"));
            XmlNode node = xdTemplate.CreateElement(xmlNodeName);

            XmlHelper.AddAttribute(xdTemplate, node, "Name", Name);

            // BackColor is written only when it differs from the default, and FromXmlNode keeps
            // the current colour when the attribute is absent.
            if (BackColor != ApplicationConstants.DefaultLayoutElementBackColor)
            {
                string backcolorString = ColorHelper.ConvertToString(BackColor);
                XmlHelper.AddAttribute(xdTemplate, node, "BackColor", backcolorString);
            }

            return node;
        }


        /// <summary>
        /// Uses the same image builder as GetImage, but returns the result typed as object.
        /// </summary>
        public virtual object GetPosImage()
        {
            LayoutElementImageBuilder builder = GetLayoutImageBuilder();

            return builder.GetImage();
        }

        public virtual Image GetImage()
        {
            LayoutElementImageBuilder builder = GetLayoutImageBuilder();

            return builder.GetImage();
        }

        public virtual string GetPrintText()
        {
            LayoutElementPrintTextBuilder builder = GetLayoutElmentPrintTextBuilder();

            return builder.GetPrintText();
        }

        /// <summary>
        /// Each Move method returns false with no change when there is no parent, the parent has at
        /// most one child, or the element is already at the target end.
        /// </summary>
        public bool MoveFirst()
        {
            if (Parent == null)
            {
                return false;
            }

            if (Parent.Children == null || Parent.Children.Count <= 1)
            {
                return false;
            }

            int index = Parent.Children.IndexOf(this);

            if (index == 0)
            {
                //已经在第一的位置了
                return false;
            }

            // The element is removed first and then inserted at 0, so the list length is
            // unchanged.
            Parent.Children.Remove(this);
            Parent.Children.Insert(0, this);

            return true;
        }

        /// <summary>
        /// The index is taken before removal. Removing the element shifts later items left, so
        /// index - 1 is one place earlier in the shortened list. For [A,B,C] moving C: removal
        /// leaves [A,B], and inserting at 1 gives [A,C,B].
        /// </summary>
        public bool MovePrevious()
        {
            if (Parent == null)
            {
                return false;
            }

            if (Parent.Children == null || Parent.Children.Count <= 1)
            {
                return false;
            }

            int index = Parent.Children.IndexOf(this);
            if (index == 0)
            {
                //已经在第一的位置了
                return false;
            }

            Parent.Children.Remove(this);
            Parent.Children.Insert(index - 1, this);

            return true;
        }

        /// <summary>
        /// The index is taken before removal, so index + 1 in the shortened list is one step later.
        /// For [A,B,C] moving A: removal leaves [B,C], and inserting at 1 gives [B,A,C].
        /// </summary>
        public bool MoveNext()
        {
            if (Parent == null)
            {
                return false;
            }

            if (Parent.Children == null || Parent.Children.Count <= 1)
            {
                return false;
            }

            int index = Parent.Children.IndexOf(this);
            if (index == Parent.Children.Count - 1)
            {
                //已经在最后面的位置了
                return false;
            }

            Parent.Children.Remove(this);
            Parent.Children.Insert(index + 1, this);

            return true;
        }

        public bool MoveLast()
        {
            if (Parent == null)
            {
                return false;
            }

            if (Parent.Children == null || Parent.Children.Count <= 1)
            {
                return false;
            }

            int index = Parent.Children.IndexOf(this);
            if (index == Parent.Children.Count - 1)
            {
                //已经在最后面的位置了
                return false;
            }

            Parent.Children.Remove(this);
            Parent.Children.Add(this);

            return true;
        }

        /// <summary>
        /// Returns false without raising Removed when there is no parent or the parent's child list
        /// is null or empty.
        /// </summary>
        public bool Remove()
        {
            if (Parent == null)
            {
                return false;
            }

            if (Parent.Children == null || Parent.Children.Count == 0)
            {
                return false;
            }

            Parent.Children.Remove(this);
            FireDeleted();
            return true;
        }

        /// <summary>
        /// Appends a child and raises ChildInserted with its index, the last position. The parent
        /// link is set before the duplicate check. A child already in the list causes an exception.
        /// </summary>
        public void AddChild(ILayoutElement layoutElement)
        {
            layoutElement.Parent = this;
            if (Children.Contains(layoutElement))
            {
                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0004);
            }

            // Every added child's name is replaced by a new GUID string, so GetLayoutElement can
            // find it by a unique name.
            layoutElement.Name = Guid.NewGuid().ToString();
            Children.Add(layoutElement);

            FireChildInserted(layoutElement, Children.Count - 1);
        }

        private void FireChildInserted(ILayoutElement layoutElement, int index)
        {
            if (ChildInserted != null)
            {
                ChildInserted(this, new ChildInsertedEventArgs(layoutElement, index));
            }
        }

        private void FireDeleted()
        {
            if (Removed != null)
            {
                Removed(this, new EventArgs());
            }
        }
        
        
    
        public virtual void FillData(IValueParseContext context)
        {
            LayoutElementDataFiller dataFiller = GetLayoutDataFiller();

            dataFiller.FillData(context);
        }

        /// <summary>
        /// Clones by serialising to a fresh XmlDocument and rebuilding through
        /// LayoutElementFactory. The copy holds only what this type's ToXmlNode writes, and it has
        /// no parent.
        /// </summary>
        public virtual ILayoutElement Copy()
        {
            

            XmlDocument xmlDocument = new XmlDocument();
            XmlNode xmlNode = ToXmlNode(xmlDocument);

            LayoutElement layoutElement = LayoutElementFactory.GetLayoutElement(xmlNode);

            return layoutElement;
        }

        /// <summary>
        /// A null element or a root element (one with no parent) leaves the tree unchanged.
        /// Otherwise the new element takes this element's index in the parent, which pushes this
        /// element one place later.
        /// </summary>
        public virtual void InsertBefore(ILayoutElement newLayoutElement)
        {
            if (newLayoutElement == null)
            {
                return;
            }

            if (Parent == null)
            {
                //不允许在根节点前插入；
                return;
            }

            ILayoutElement parent = Parent;

            int insertIndex = parent.Children.IndexOf(this);

            parent.Insert(insertIndex, newLayoutElement);
        }

        /// <summary>
        /// Unlike AddChild, Insert neither renames the child nor checks for duplicates. It sets the
        /// parent link, inserts at the given index and raises ChildInserted with that index.
        /// </summary>
        public void Insert(int insertIndex, ILayoutElement newLayoutElement)
        {
            newLayoutElement.Parent = this;
            Children.Insert(insertIndex, newLayoutElement);
            if (ChildInserted != null)
            {
                ChildInsertedEventArgs args = new ChildInsertedEventArgs(newLayoutElement, insertIndex);
                ChildInserted(this,args);
            }
        }

        /// <summary>
        /// Moves layoutElement so it sits directly before this element. It is first detached from
        /// its current place: through Remove, which raises Removed, when its parent differs, or by
        /// plain list removal when both share a parent.
        /// </summary>
        public virtual bool MoveBefore(ILayoutElement layoutElement)
        {
            if (Parent == layoutElement.Parent &&(Parent.Children.IndexOf(this) - 1) == Parent.Children.IndexOf(this))
            {
                return false;
            }

            if (!Parent.Equals( layoutElement.Parent))
            {
                layoutElement.Remove();
            }
            else
            {
                Parent.Children.Remove(layoutElement);
            }

            // InsertBefore looks up this element's index after the removal above, so the index is
            // still correct when both elements share a parent.
            InsertBefore(layoutElement);

            return true;

        }

        /// <summary>
        /// Raised by AddChild and Insert with the new child and its index in Children.
        /// </summary>
        public event ChildInsertedEventHandler ChildInserted;

        /// <summary>
        /// Depth-first, pre-order search: this element is checked first, then each child subtree in
        /// list order, and the first match is returned. The search returns null when nothing
        /// matches.
        /// </summary>
        public virtual ILayoutElement GetLayoutElement(string name)
        {
            if (Name == name)
            {
                return this;
            }
            if(Children == null)
            {
                return null;
            }
            foreach (ILayoutElement child in Children)
            {
                ILayoutElement layout = child.GetLayoutElement(name);
                if(layout != null)
                {
                    return layout;
                }
            }
            return null;
        }


        /// <summary>
        /// Each subclass supplies the print-text builder used by GetPrintText. The image builder
        /// below is used by GetImage and GetPosImage, and the data filler by FillData.
        /// </summary>
        protected abstract LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder();

        protected abstract LayoutElementImageBuilder GetLayoutImageBuilder();

        protected abstract LayoutElementDataFiller GetLayoutDataFiller();
    }
}
