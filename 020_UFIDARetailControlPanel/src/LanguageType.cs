/*
 * Display languages; None is 0, the default for an unset value.
 */
namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 语言
    /// </summary>
    public enum LanguageType
    {
        None=0,
        English=1,
        SimplifiedChinese=2,
        TraditionalChinese=3
    }
}
