/*
 * Pairs a display text with any value for a list item; a combo box shows the text because ToString
 * returns it.
 */
using System.Windows.Forms;

using UFIDA.U8.Portal.UControls;


namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 选项列表项
    /// </summary>
    public class ComboBoxRowItem
    {

        private string _text;
        public string Text
        {
            get { return _text; }
            set { _text = value; }
        }

        private object _value;
        public object Value
        {
            get { return _value; }
            set { _value = value; }
        }

        //显示的键值
       public  override  string  ToString()
        {
            return _text;
        }
    }
}
