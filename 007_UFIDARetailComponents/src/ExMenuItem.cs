using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 扩展的菜单项类
    /// </summary>
    public class ExMenuItem : MenuItem
    {
        /// <summary>
        /// Starts as an empty string rather than null, so a Key that is never set reads as "" in
        /// click handlers.
        /// </summary>
        private string m_sKey = "";

        /// <summary>
        /// Initializes a new instance of the <see cref="ExMenuItem"/> class.
        /// </summary>
        /// <param name="text">菜单显示的文字</param>
        public ExMenuItem(string text)
            : base()
        {
            this.Text = text;
        }

        /// <summary>
        /// 获得或设置菜单的键值，用于点击事件中 区分点击了那个菜单
        /// </summary>
        public string Key
        {
            get { return m_sKey; }
            // Null is stored as given; nothing here turns it back into "".
            set { m_sKey = value; }
        }
    }
}
