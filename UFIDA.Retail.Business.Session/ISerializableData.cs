namespace UFIDA.Retail.Business.Session
{
    /// <summary>
    /// 可记入会话（VouchSession）以便中断后修复的单据数据
    /// </summary>
    public interface ISerializableData
    {
    }
}
