namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 数字输入框：模板和录入界面按此名称查找的数量等数字控件，即 UNumbericText
    /// </summary>
    public class ExNumbericText : UNumbericText
    {
        /// <summary>
        /// 输入框（选中、只读、焦点、鼠标事件）
        /// </summary>
        public new System.Windows.Forms.TextBox TextBox
        {
            get { return base.TextBox.TextBox; }
        }
    }
}
