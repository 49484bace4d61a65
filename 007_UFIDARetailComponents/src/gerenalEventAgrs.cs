/*
 * Event data passed from a control to its handlers. It carries the control's name and type, the
 * event name, the original event arguments, optional form data as an XML string and a free-form
 * extension object. Handlers can set Cancel to signal cancellation; it starts as false. Every
 * member is a plain read/write property over a private field, so any value can be replaced after
 * construction.
 */
using System;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Interface to controls
    /// 接口EventsArgs类
    /// </summary>
    public class gerenalEventAgrs : System.EventArgs
    {
        private string sControlName;		//控件名
        private string sControlType;		//控件类型
        private string sEventName;			//事件发生名
        private string sXml;				//表单
        /// <summary>
        /// Kept as object, so handlers must cast it to the concrete EventArgs type they expect.
        /// </summary>
        private object oSourceArg;			//传过来的EventArgs
        /// <summary>
        /// Neither constructor sets this field; it is filled only through ExtendProperties.
        /// </summary>
        private object oExtendProperties;

        /// <summary>
        /// Defaults to false, so an event is not cancelled unless a handler sets Cancel.
        /// </summary>
        private bool _cancel;    //是否取消


        /// <summary>
        /// This overload leaves Xml null; use the other constructor or the Xml setter to supply
        /// form data.
        /// </summary>
        public gerenalEventAgrs(string Name, string sType, string sEventName, object e)
        {
            sControlName = Name;
            sControlType = sType;
            this.sEventName = sEventName;
            oSourceArg = e;
        }

        /// <summary>
        /// Same as the four-argument constructor, but it also stores the form data as an XML
        /// string.
        /// </summary>
        public gerenalEventAgrs(string Name, string sType, string sEventName, string XML, object e)
        {
            sControlName = Name;
            sControlType = sType;
            this.sEventName = sEventName;
            this.sXml = XML;
            oSourceArg = e;
        }
        /// <summary>
        /// 获取或设置一个值，该值指示是否应取消事件。
        /// </summary>
        public bool Cancel
        {
            get { return _cancel; }
            set { _cancel = value; }
        }
        /// <summary>
        /// 获取或设置与当时的事件相关的表单数据,以xml格式返回
        /// </summary>
        public string Xml
        {
            get
            {
                return sXml;
            }
            set
            {
                sXml = value;
            }
        }

        /// <summary>
        /// 根据需要添加
        /// </summary>
        public object ExtendProperties
        {
            get
            {
                return oExtendProperties;
            }
            set
            {
                oExtendProperties = value;
            }
        }
        /// <summary>
        /// 控件名
        /// </summary>
        public string ControlName
        {
            get
            {
                return sControlName;
            }
            set
            {
                sControlName = value;
            }
        }
        /// <summary>
        /// 控件类型
        /// </summary>
        public string ControlType
        {
            get
            {
                return sControlType;
            }
            set
            {
                sControlType = value;
            }
        }
        /// <summary>
        /// 事件名
        /// </summary>
        public string EventsName
        {
            get
            {
                return sEventName;
            }
            set
            {
                sEventName = value;
            }
        }
        /// <summary>
        /// 传过来的EventsArgs
        /// </summary>
        public object SourceArgs
        {
            get
            {
                return oSourceArg;
            }
            set
            {
                oSourceArg = value;
            }
        }
    }
}
