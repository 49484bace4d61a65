/*
 * Reads font settings from a receipt template XML and pushes them onto a retail form.
 * FontFormRetailStyle can only be created through GetFontStyle, and only when the document has a
 * "Root/字体控制" node. Its InitFont turns each known child node into a Font held in one of seven
 * properties. FontApplier builds that style object in its constructor. Each Init or Apply call
 * then reloads the fonts from the XML and, when a form was given, copies all seven onto the
 * matching FormRetail properties.
 */
using System;
using System.Xml;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 主要用于控件的字体模板参数设置
    /// </summary>
    public class FontFormRetailStyle
    {
        /// <summary>
        /// 相关的属性定义
        /// </summary>
        private Font fontBillDate;

        private Font fontGridAlternatingRow;

        private Font fontGridCaption;

        private Font fontGridRow;

        private Font fontShortCut;

        /// <summary>
        /// The whole template document, not just the font section. InitFont reads from it on every
        /// call, so replacing it through the setter changes what the next InitFont or Apply loads.
        /// </summary>
        private XmlDocument templete;

        private Font fontStoreName;

        private Font fontTotal;

        public XmlDocument Templete
        {
            get
            {
                return this.templete;
            }
            set
            {
                this.templete = value;
            }
        }

        public Font FontGridCaption
        {
            get
            {
                return this.fontGridCaption;
            }
            set
            {
                this.fontGridCaption = value;
            }
        }

        public Font FontGridRow
        {
            get
            {
                return this.fontGridRow;
            }
            set
            {
                this.fontGridRow = value;
            }
        }

        public Font FontGridAlternatingRow
        {
            get
            {
                return this.fontGridAlternatingRow;
            }
            set
            {
                this.fontGridAlternatingRow = value;
            }
        }

        public Font FontBillDate
        {
            get
            {
                return this.fontBillDate;
            }
            set
            {
                this.fontBillDate = value;
            }
        }

        public Font FontShortCut
        {
            get
            {
                return this.fontShortCut;
            }
            set
            {
                this.fontShortCut = value;
            }
        }

        public Font FontStoreName
        {
            get
            {
                return this.fontStoreName;
            }
            set
            {
                this.fontStoreName = value;
            }
        }

        public Font FontTotal
        {
            get
            {
                return this.fontTotal;
            }
            set
            {
                this.fontTotal = value;
            }
        }

        /// <summary>
        /// Private so that instances come only from GetFontStyle, which has already checked that
        /// the document holds the font control section.
        /// </summary>
        private FontFormRetailStyle(XmlDocument doc)
        {
            this.Templete = doc;
        }

        /// <summary>
        /// 提取字体样式实体
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public static FontFormRetailStyle GetFontStyle(XmlDocument doc)
        {
            // Returns null both for a null document and for one lacking "Root/字体控制", so callers
            // such as FontApplier must allow for a null style.
            if (doc != null)
            {
                XmlNode ff = doc.SelectSingleNode("Root/字体控制");
                if (ff != null)
                {
                    return new FontFormRetailStyle(doc);
                }
            }
            return null;
        }

        /// <summary>
        /// 初始化模板相关的Font
        /// </summary>
        public void InitFont()
        {
            if (this.Templete == null)
            {
                throw new NullReferenceException(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0002);
            }

            try
            {
                // Checked again because the document may have been swapped since GetFontStyle
                // looked at it. An absent section leaves every font as it was.
                XmlNode fonts = this.Templete.SelectSingleNode("Root/字体控制");
                if (fonts == null)
                {
                    return;
                }

                // Each child node is optional, and a missing one leaves its property unchanged,
                // which is null on the first call. Nodes are read in this fixed order, so if one
                // throws, the fonts before it are kept and those after it are not loaded.
                XmlNode fontnode = fonts.SelectSingleNode("网格标题行字体");
                if (fontnode != null)
                {
                    this.FontGridCaption = this.FormatOneFont(fontnode);
                }

                // The "网格偶数行字体" node feeds FontGridRow, while "网格奇数行字体" below feeds
                // FontGridAlternatingRow.
                fontnode = fonts.SelectSingleNode("网格偶数行字体");
                if (fontnode != null)
                {
                    this.FontGridRow = this.FormatOneFont(fontnode);
                }

                fontnode = fonts.SelectSingleNode("网格奇数行字体");
                if (fontnode != null)
                {
                    this.FontGridAlternatingRow = this.FormatOneFont(fontnode);
                }

                fontnode = fonts.SelectSingleNode("店名字体");
                if (fontnode != null)
                {
                    this.FontStoreName = this.FormatOneFont(fontnode);
                }

                fontnode = fonts.SelectSingleNode("汇总字体");
                if (fontnode != null)
                {
                    this.FontTotal = this.FormatOneFont(fontnode);
                }

                fontnode = fonts.SelectSingleNode("快捷按钮字体");
                if (fontnode != null)
                {
                    this.FontShortCut = this.FormatOneFont(fontnode);
                }

                fontnode = fonts.SelectSingleNode("单据日期字体");
                if (fontnode != null)
                {
                    this.FontBillDate = this.FormatOneFont(fontnode);
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and swallowed, so callers get partially loaded fonts
                // rather than an exception. Failures include a missing attribute, an unparsable
                // size, or an unknown family or style name.
                Logger.WriteLine(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0003 + ex.ToString());
            }
        }

        private Font FormatOneFont(XmlNode node)
        {
            // The node needs FontSize, FontFamily and FontStyle attributes; a missing one makes
            // the indexer return null and the .Value access throw. The size is parsed with the
            // current culture and taken in points. The style is matched case-insensitively and may
            // combine flags. For example, FontSize="12", FontFamily="宋体", FontStyle="bold, italic"
            // gives a 12 pt font with Bold and Italic set.
            string size = node.Attributes["FontSize"].Value;
            string family = node.Attributes["FontFamily"].Value;
            string style = node.Attributes["FontStyle"].Value;
            Font font = new Font(new FontFamily(family), float.Parse(size), (FontStyle)Enum.Parse(typeof(FontStyle), style, true));
            return font;
        }
    }
    /// <summary>
    /// 实现IApply这个接口
    /// </summary>
    public class FontApplier : IApply
    {
        /// <summary>
        /// Null when the document has no font control section, in which case Init does nothing.
        /// </summary>
        private FontFormRetailStyle fontStyles;

        /// <summary>
        /// Set only by the FormRetail constructor or the RetailForm setter. Without it, Init loads
        /// the fonts but applies them nowhere.
        /// </summary>
        private FormRetail retailForm;

        private IFontSetter iFontSetter;

        /// <summary>
        /// 构造函数 提供XmlDocument文档参数的
        /// </summary>
        /// <param name="doc"></param>
        public FontApplier(XmlDocument doc)
        {
            this.fontStyles = FontFormRetailStyle.GetFontStyle(doc);
            // Constructing already parses the template and applies the fonts to any form given. An
            // explicit Apply is needed only after changing RetailForm or FontStyles.
            this.Init();
        }

        /// <summary>
        /// 构造函数 提供XmlDocument文档参数和Form参数的 需要在Form里定义相关的xxxFont的属性和它类型的Font
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="retailForm"></param>
        public FontApplier(XmlDocument doc, FormRetail retailForm)
        {
            this.fontStyles = FontFormRetailStyle.GetFontStyle(doc);
            this.retailForm = retailForm;
            this.Init();
        }

        /// <summary>
        /// 构造函数 提供XmlDocument和一个实现接口IFontSetter的类对象
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="iFontSetter"></param>
        public FontApplier(XmlDocument doc, IFontSetter iFontSetter)
        {
            this.fontStyles = FontFormRetailStyle.GetFontStyle(doc);
            this.iFontSetter = iFontSetter;
            this.Init();
        }

        #region 属性定义
        /// <summary>
        /// 字体模板参数实体
        /// </summary>
        public FontFormRetailStyle FontStyles
        {
            get { return this.fontStyles; }
            set { this.fontStyles = value; }
        }

        /// <summary>
        /// 当前Form
        /// </summary>
        public FormRetail RetailForm
        {
            get { return this.retailForm; }
            set { this.retailForm = value; }
        }
        #endregion

        /// <summary>
        /// 为RetailForm设置字体模板参数
        /// </summary>
        private void Init()
        {
            if (this.fontStyles != null)
            {
                // Each call reparses the XML and creates new Font objects that replace the
                // previous ones in the style.
                this.fontStyles.InitFont();
            }
            if (this.retailForm != null && this.fontStyles != null)
            {
                // All seven fonts are copied without checks. A font whose node was missing is
                // written to the form as null on the first call, or as its earlier value on later
                // calls.
                this.retailForm.FontBillDate = this.fontStyles.FontBillDate;
                this.retailForm.FontGridAlternatingRow = this.fontStyles.FontGridAlternatingRow;
                this.retailForm.FontGridCaption = this.fontStyles.FontGridCaption;
                this.retailForm.FontGridRow = this.fontStyles.FontGridRow;
                this.retailForm.FontShortCut = this.fontStyles.FontShortCut;
                this.retailForm.FontStoreName = this.fontStyles.FontStoreName;
                this.retailForm.FontTotal = this.fontStyles.FontTotal;
            }
        }

        /// <summary>
        /// 外部客户显式调用这个方法将分析出来的XmlDocument中包含的字体模板参数设置到RetailForm中
        /// </summary>
        public void Apply()
        {
            // Repeats the construction-time Init, for example after RetailForm was set on an
            // applier built with only the document.
            this.Init();
        }
    }
}
