namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 数字输入框：模板和录入界面按此名称查找的数量等数字控件，即 UNumbericText
    /// </summary>
    public class ExNumbericText : UNumbericText
    {
    }
}
