namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 本地提示信息：InputData 以别名 GL 引用此类，未调用其成员
    /// </summary>
    public static class GetLocalMessageHelper
    {
    }
}
