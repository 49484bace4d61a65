/*
 * Bundles what a detail event needs: the detail form, its parent form, an XML configuration node
 * and an optional HandleEvent callback. It declares no base class. Every property is a plain
 * get/set over a backing field with no checks, so nulls are stored as given. Callers either pass
 * the form and config values to the constructor or fill any property afterwards.
 */
using System.Xml;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
	/// 明细事件参数类.
	/// </summary>
    public class DetailEventArgs
    {
        private Form _detailForm;
        /// <summary>
        /// 明细窗口
        /// </summary>
        public Form DetailForm
        {
            get 
            { 
                return _detailForm;
            }
            set
            {
                _detailForm = value; 
            }
        }

        private Form _parentForm;
        /// <summary>
        /// 父窗口
        /// </summary>
        public Form ParentForm
        {
            get
            {
                return _parentForm;
            }
            set
            {
                _parentForm = value;
            }
        }

        private XmlNode _configNode;
        /// <summary>
        /// The setter keeps the same XmlNode reference it is given, so changes to the node stay
        /// visible through this property.
        /// </summary>
        public XmlNode ConfigNode
        {
            get
            {
                return _configNode;
            }
            set
            {
                _configNode = value;
            }
        }

        private HandleEvent _handleEvent;
        /// <summary>
        /// 事件句柄,类型于EventHandle,主要用于ToolBar类型的事件.
        /// </summary>
        public HandleEvent HandleEvent
        {
            get
            {
                return _handleEvent;
            }
            set
            {
                _handleEvent = value;
            }
        }

        /// <summary>
        /// Leaves all four properties at their defaults; the caller then fills them through the
        /// setters.
        /// </summary>
        public DetailEventArgs()
        {
        }

        /// <summary>
        /// 构造函数.
        /// </summary>
        /// <param name="detailForm"></param>
        /// <param name="parentForm"></param>
        /// <param name="configNode"></param>
        public DetailEventArgs(Form detailForm, Form parentForm, XmlNode configNode)
        {
            // The three-argument form does not set HandleEvent, so that must be assigned
            // separately when a callback is needed.
            this.DetailForm = detailForm;
            this.ParentForm = parentForm;
            this.ConfigNode = configNode;
        }
    }
}
