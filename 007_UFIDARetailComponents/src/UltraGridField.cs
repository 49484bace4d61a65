/*
 * Holds one grid column definition: caption, mapping name, format, width, locking, summary, edit,
 * filter and style settings. The XmlElement constructor fills every field from the element's
 * attributes through Tools helpers. Letter codes for Style and DataType are mapped to a
 * ColumnStyle and a System.Type. The caption can be passed through SysPara when the parent element
 * carries the dynamic-caption flag. The properties store and return the values without checking
 * them.
 */
using System;
using System.Xml;
using System.Drawing;

using UFIDA.U8.Portal.Controls;
using System.Security;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Interfaces;
namespace UFIDA.Retail.Components
{
    /// <summary> 
    /// 列定义
    /// </summary>
    [Serializable()]
    public class UltraGridField
    {
        /// <summary>
        /// This attribute is read from the column node's parent element, not from the column
        /// itself, so one flag covers every column under that parent.
        /// </summary>
        private const string C_STR_ATTR_DYNAMICCAPTION = "IsDynamicCaption";
        private string                  mCaption = string.Empty;                   // 标题文本
        private bool                    mHidden;                                   // 是否隐藏
        private string                  mMappingName = string.Empty;               // 字段名称
        private string                  mFormat = string.Empty;                    // 格式串
        /// <summary>
        /// These initializers hold only for the parameterless constructor. The XmlElement
        /// constructor overwrites each of them with whatever the Tools helpers return.
        /// </summary>
        private string                  mAlign  = "0";                             // 对齐方式
        private int                     mWidth;                                    // 宽度
        private int                     mMaxLength;           // 最大长度
        private bool                    mAllowColLock;        // 是否允许锁列
        private bool                    mColLockState;        // 初始是否锁定
        private bool                    mAllowRowSummary;     // 是否允许列统计
        private bool                    mShowSummary;         // 是否显示统计结果
        private string                  mShowSummaryType = string.Empty;  // 统计结果类型
        private string                  mSummaryFomula;       // 统计结果公式
        private bool                    mAllowEdit;           // 是否允许编辑
        private System.Type             mDataType = typeof(string);  // 对应数据库字段类型
        private ColumnStyle             mStyle = ColumnStyle.Default;       // 列风格
        private bool                    mAllowFilter;         // 是否允许过滤
        private string                  mControls = string.Empty;     // 支持控件   
        private string                  mProperties = string.Empty;    // 支持属性  
        private bool                    mSupportMultiLanguage = false; //添加是否支持多语言处理属性

        /// <summary>
        /// Leaves every field at its initializer: the column is visible, read-only, unfiltered,
        /// string-typed and Default style, with empty caption, mapping name and format, and Align
        /// "0".
        /// </summary>
        public UltraGridField()
        {
        }

        public UltraGridField(XmlElement node)
        {
            mCaption = GetCaption(node);
            mMappingName = Tools.GetStringAttribute(node, "MappingName");
            // Format is resolved through Tools.GetFormatText together with the mapping name, so
            // this line must stay after mMappingName is read.
            mFormat = Tools.GetFormatText(Tools.GetStringAttribute(node, "Format"), mMappingName); // 格式
            mWidth = Tools.GetIntAttribute(node, "Width");                        // 设置列宽
            mMaxLength = Tools.GetIntAttribute(node, "MaxLength");            // 文本只能输入长度
            mAlign = Tools.GetStringAttribute(node, "Align");                  // 文本显示的位置
            mAllowColLock = Tools.GetBoolAttribute(node, "AllowColLock");   // 是否允许被锁定
            mColLockState = Tools.GetBoolAttribute(node, "ColLockState");   // 初始是否被锁定
            mAllowRowSummary = Tools.GetBoolAttribute(node, "AllowRowSummary"); // 列汇总
            mShowSummary = Tools.GetBoolAttribute(node, "ShowSummary");          // 是否显示汇总栏
            mShowSummaryType = Tools.GetStringAttribute(node, "ShowSummaryType"); // 汇总方式
            mSummaryFomula = Tools.GetStringAttribute(node, "SummaryFomula");   // 自定义汇总方式
            mHidden = Tools.GetBoolAttribute(node, "Hidden");                     // 是否隐藏
            mAllowEdit = Tools.GetBoolAttribute(node, "AllowEdit");              // 是否允许修改
            mAllowFilter = Tools.GetBoolAttribute(node, "AllowFilter");          // 是否允许按列进行过滤
            mSupportMultiLanguage = Tools.GetBoolAttribute(node, "SupportMultiLanguage");//添加是否支持多语言处理属性

            // Style codes are compared after ToUpper, so "dt" and "DT" both give DateTime and "T"
            // gives TimeOnly. Any code not listed falls back to ColumnStyle.Default.
            switch (Tools.GetStringAttribute(node, "Style").ToUpper())
            {   // 列样式
                case "D":  // 下拉列表
                    mStyle = ColumnStyle.DropDown;
                    break;
                case "T":  // 日期时间
                    mStyle = ColumnStyle.TimeOnly;
                    break;
                case "DT": // 日期时间
                    mStyle = ColumnStyle.DateTime;
                    break;
                case "B":  // 选择框
                    mStyle = ColumnStyle.CheckBox;
                    break;
                case "L":
                    mStyle = ColumnStyle.DropDownList;
                    break;
                case "I":
                    mStyle = ColumnStyle.Image;
                    break;
                default:
                    mStyle = ColumnStyle.Default;
                    break;
            }
            // Data type codes are also upper-cased. "Q" and "M" both map to decimal, and any other
            // code, including a missing one, gives string, which matches the field's initializer.
            switch (Tools.GetStringAttribute(node, "DataType").ToUpper())
            {   // 数据类型
                case "D":
                    mDataType = typeof(System.DateTime);
                    break;
                case "Q":
                    mDataType = typeof(decimal);
                    break;
                case "M":
                    mDataType = typeof(decimal);
                    break;
                case "B":
                    mDataType = typeof(bool);
                    break;
                case "G":
                    mDataType = typeof(System.Guid);
                    break;
                default:
                    mDataType = typeof(string);
                    break;
            }

            // Controls and Properties are kept as the raw attribute strings. Nothing in this class
            // splits or checks them.
            mControls = Tools.GetStringAttribute(node, "Controls");
            mProperties = Tools.GetStringAttribute(node, "Properties");
        }

        /// <summary>
        /// 列标题
        /// </summary>
        public string Caption
        {
            get { return mCaption; }
            set { mCaption = value; }
        }

        /// <summary>
        /// 是否隐藏
        /// </summary>
        public bool Hidden
        {
            get { return mHidden; }
            set { mHidden = value; }
        }

        /// <summary>
        /// 对应字段名
        /// </summary>
        public string MappingName
        {
            get { return mMappingName; }
            set { mMappingName = value; }
        }

        /// <summary>
        /// 格式
        /// </summary>
        public string Format
        {
            get { return mFormat; }
            set { mFormat = value; }
        }

        /// <summary>
        /// 内容对齐方式
        /// </summary>
        public string Align
        {
            get { return mAlign; }
            set { mAlign = value; }
        }

        /// <summary>
        /// 显示宽度
        /// </summary>
        public int Width
        {
            get { return mWidth; }
            set { mWidth = value; }
        }

        /// <summary>
        /// 最大长度
        /// </summary>
        public int MaxLength
        {
            get { return mMaxLength; }
            set { mMaxLength = value; }
        }

        /// <summary>
        /// 允许锁列
        /// </summary>
        public bool AllowColLock
        {
            get { return mAllowColLock; }
            set { mAllowColLock = value; }
        }

        /// <summary>
        /// 锁定状态
        /// </summary>
        public bool ColLockState
        {
            get { return mColLockState; }
            set { mColLockState = value; }
        }

        /// <summary>
        /// 允许行统计
        /// </summary>
        public bool AllowRowSummary
        {
            get { return mAllowRowSummary; }
            set { mAllowRowSummary = value; }
        }

        /// <summary>
        /// 是否显示统计结果
        /// </summary>
        public bool ShowSummary
        {
            get { return mShowSummary; }
            set { mShowSummary = value; }
        }

        /// <summary>
        /// 统计结果类型
        /// </summary>
        public string ShowSummaryType
        {
            get { return mShowSummaryType; }
            set { mShowSummaryType = value; }
        }

        /// <summary>
        /// 统计结果公式
        /// </summary>
        public string SummaryFormula
        {
            // The property is spelt SummaryFormula, but both the backing field and the XML
            // attribute it is read from are spelt SummaryFomula.
            get { return mSummaryFomula; }
            set { mSummaryFomula = value; }
        }

        /// <summary>
        /// 编辑状态
        /// </summary>
        public bool AllowEdit
        {
            get { return mAllowEdit; }
            set { mAllowEdit = value; }
        }

        /// <summary>
        /// 列样式
        /// </summary>
        public ColumnStyle Style
        {
            // Setting Style or DataType through these properties stores the value directly and
            // skips the letter-code mapping used by the XML constructor.
            get { return mStyle; }
            set { mStyle = value; }
        }

        /// <summary>
        /// 数据类型
        /// </summary>
        public System.Type DataType
        {
            get { return mDataType; }
            set { mDataType = value; }
        }

        /// <summary>
        /// 允许列名字段的筛选
        /// </summary>
        public bool AllowFilter
        {
            get { return mAllowFilter; }
            set { mAllowFilter = value; }
        }
        /// <summary>
        /// 可控制的控件
        /// </summary>
        public string Controls
        {
            get { return mControls; }
            set { mControls = value; }
        }

        /// <summary>
        /// 可控制的属性
        /// </summary>
        public string Properties
        {
            get { return mProperties; }
            set { mProperties = value; }
        }

        /// <summary>
        /// 是否支持多语言
        /// </summary>
        public bool SupportMultiLanguage
        {
            get
            {
                return mSupportMultiLanguage;
            }
            set
            {
                mSupportMultiLanguage = value;
            }
        }

        /// <summary>
        /// Returns the Caption attribute as written, unless the parent element's IsDynamicCaption
        /// flag is on. In that case the caption is returned after passing through
        /// SysPara.MatchSystemParamString.
        /// </summary>
        private string GetCaption(XmlElement node)
        {
            string captionValue = Tools.GetStringAttribute(node, "Caption");
            // The lowered flag is searched for inside the string "true,1", so "true", "True" and
            // "1" turn it on, while "false" and "0" do not.
            bool flag = "true,1".IndexOf(Tools.GetStringAttribute(node.ParentNode as XmlElement, C_STR_ATTR_DYNAMICCAPTION).ToLower()) >= 0;
            if (flag)
            {
                return SysPara.MatchSystemParamString(captionValue);
            }
            return captionValue;
        }
    }
}
