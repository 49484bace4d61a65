/*
 * A section of a receipt template that groups child rows under a title. It carries a data source
 * and table binding, a hide flag with a formula, and an every-page flag. FromXmlNode reads these
 * attributes and builds the children through LayoutElementFactory. ToXmlNode writes back the
 * title, any non-default values and the children, so the two calls round-trip. At print time,
 * GetPrintImages and GetPrintTexts produce one entry per child, in order, unless the runtime
 * Visible flag is off.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// 小票布局的段：若干行，按数据源的表逐行重复，可按条件隐藏
    /// </summary>
    public class SectionLayoutElement : LayoutElement
    {
        public SectionLayoutElement()
        {
            // Children must exist before FromXmlNode appends to it.
            Children = new List<ILayoutElement>();
        }

        private string title = ApplicationConstants.DefaultSectionLayoutElementTitle;
        [UDisplayName("RES_STR_INFO_0045", "标题")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public string Title
        {
            get { return title; }
            set { title = value; }
        }

        private string dataSourceName = string.Empty;
        [UDisplayName("RES_STR_INFO_0042", "数据源")]
        [UCategory("RES_STR_INFO_0043", "数据")]
        public string DataSourceName
        {
            get { return dataSourceName; }
            set { dataSourceName = value; }
        }

        private string tableName = string.Empty;
        [UDisplayName("RES_STR_INFO_0044", "数据表")]
        [UCategory("RES_STR_INFO_0043", "数据")]
        public string TableName
        {
            get { return tableName; }
            set { tableName = value; }
        }

        private bool isHidden;
        [UDisplayName("RES_STR_INFO_0046", "隐藏")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public bool IsHidden
        {
            get { return isHidden; }
            set { isHidden = value; }
        }

        private string hiddenFormula = string.Empty;
        [UDisplayName("RES_STR_INFO_0055", "隐藏条件")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public string HiddenFormula
        {
            get { return hiddenFormula; }
            set { hiddenFormula = value; }
        }

        private bool isEveryPage;
        [UDisplayName("RES_STR_INFO_0047", "每页打印")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public bool IsEveryPage
        {
            get { return isEveryPage; }
            set { isEveryPage = value; }
        }

        /// <summary>
        /// A runtime switch, neither saved to XML nor shown in the property grid. When it is false,
        /// the section yields no images and no texts. It is separate from IsHidden, which is saved.
        /// </summary>
        private bool visible = true;
        [System.ComponentModel.Browsable(false)]
        public bool Visible
        {
            get { return visible; }
            set { visible = value; }
        }

        /// <summary>
        /// Runtime only, and never saved.
        /// </summary>
        private bool expanded = true;
        [System.ComponentModel.Browsable(false)]
        public bool Expanded
        {
            get { return expanded; }
            set { expanded = value; }
        }

        public override void FromXmlNode(XmlNode xnLayoutElement)
        {
            // Parsed children are added to the existing list without clearing it. Call this on a
            // freshly constructed section, or the children are doubled.
            base.FromXmlNode(xnLayoutElement);
            Title = XmlHelper.GetAttributeValue(xnLayoutElement, "Title", ApplicationConstants.DefaultSectionLayoutElementTitle);
            DataSourceName = XmlHelper.GetAttributeValue(xnLayoutElement, "DataSourceName", string.Empty);
            TableName = XmlHelper.GetAttributeValue(xnLayoutElement, "TableName", string.Empty);
            // Convert.ToBoolean accepts True or False in any letter case; any other text throws
            // FormatException.
            IsHidden = Convert.ToBoolean(XmlHelper.GetAttributeValue(xnLayoutElement, "IsHidden", bool.FalseString));
            HiddenFormula = XmlHelper.GetAttributeValue(xnLayoutElement, "HiddenFormula", string.Empty);
            IsEveryPage = Convert.ToBoolean(XmlHelper.GetAttributeValue(xnLayoutElement, "IsEveryPage", bool.FalseString));
            // Every child node is offered to the factory, and nodes it returns null for are
            // skipped. Each kept child gets this section as its Parent before it joins Children.
            foreach (XmlNode xnChild in xnLayoutElement.ChildNodes)
            {
                LayoutElement child = LayoutElementFactory.GetLayoutElement(xnChild);
                if (child == null)
                {
                    continue;
                }
                child.Parent = this;
                Children.Add(child);
            }
        }

        public override XmlNode ToXmlNode(XmlDocument xdTemplate)
        {
            XmlNode xnLayoutElement = base.ToXmlNode(xdTemplate);
            // Title is always written. Empty strings and false values are left out, and reading
            // them back gives the same defaults. For example, an unhidden section with no formula
            // round-trips unchanged.
            XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "Title", Title);
            if (!string.IsNullOrEmpty(DataSourceName))
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "DataSourceName", DataSourceName);
            if (!string.IsNullOrEmpty(TableName))
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "TableName", TableName);
            if (IsHidden)
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "IsHidden", IsHidden.ToString());
            if (!string.IsNullOrEmpty(HiddenFormula))
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "HiddenFormula", HiddenFormula);
            if (IsEveryPage)
                XmlHelper.AddAttribute(xdTemplate, xnLayoutElement, "IsEveryPage", IsEveryPage.ToString());
            // Children are written in list order, which is the order FromXmlNode rebuilds them in.
            foreach (LayoutElement child in Children)
            {
                xnLayoutElement.AppendChild(child.ToXmlNode(xdTemplate));
            }
            return xnLayoutElement;
        }

        /// <summary>
        /// 段中是否有图片、条码或二维码
        /// </summary>
        internal bool HasImageLayoutElement()
        {
            // Only RowLayoutElement children are checked; any other kind of child counts as having
            // no image.
            foreach (ILayoutElement child in Children)
            {
                RowLayoutElement row = child as RowLayoutElement;
                if (row != null && row.HasImageLayoutElement())
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 每行一幅图片
        /// </summary>
        internal List<Image> GetPrintImages()
        {
            List<Image> images = new List<Image>();
            if (!Visible)
            {
                return images;
            }
            // Adds one image per child, in child order. Whatever GetImage returns is added as is,
            // including null.
            foreach (ILayoutElement child in Children)
            {
                images.Add(child.GetImage());
            }
            return images;
        }

        internal List<object> GetPosPrintImages()
        {
            // The same images as GetPrintImages, typed as object.
            return new List<object>(GetPrintImages().ToArray());
        }

        /// <summary>
        /// 每行一段文本
        /// </summary>
        internal List<string> GetPrintTexts()
        {
            List<string> texts = new List<string>();
            if (!Visible)
            {
                return texts;
            }
            // Adds one text per child, in child order.
            foreach (ILayoutElement child in Children)
            {
                texts.Add(child.GetPrintText());
            }
            return texts;
        }

        /// <summary>
        /// These overrides supply section-specific helpers bound to this element.
        /// </summary>
        protected override LayoutElementImageBuilder GetLayoutImageBuilder()
        {
            return new SectionLayoutElementImageBuilder(this);
        }

        protected override LayoutElementDataFiller GetLayoutDataFiller()
        {
            return new SectionLayoutElementDataFiller(this);
        }

        protected override LayoutElementPrintTextBuilder GetLayoutElmentPrintTextBuilder()
        {
            return new SectionLayoutElementPrintTextBuilder(this);
        }
    }
}
