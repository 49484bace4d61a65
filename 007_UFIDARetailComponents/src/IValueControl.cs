/*
 * Contract for a control with string value and caption, initialised from an XML configuration
 * element.
 */
using System.Xml;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 接口定义：IValueControl 简单值控件接口
    /// </summary>
    public interface IValueControl
    {
        string ControlValue { get; set; }
        string Caption { get; set; }
        void InitControl(XmlElement configNode);
    }
}
