using System.Data;
using UFIDA.Retail.Business.Session;

namespace UFIDA.Retail.Business.Data.Classes
{
    /// <summary>
    /// 单据保存帮助类：保存单据，并修复上次被中断保存的单据（会话 VouchSession 中记下的）
    /// </summary>
    public interface IRepaireDataHelper
    {
        /// <summary>最近一次操作的提示信息</summary>
        string Message { get; }

        /// <summary>在事务中保存单据</summary>
        bool SaveVouch(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message);

        /// <summary>
        /// 处理上次未完成的单据：没有时返回 true；修复了（或修复失败）时返回 false，由 Message 说明
        /// </summary>
        bool DealUnNormalVouch();
    }
}
