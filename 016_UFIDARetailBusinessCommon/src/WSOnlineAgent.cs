/*
 * Holds three shared messages, taken from UFIDA_Retail_Business_Common, that the online helpers
 * return for disconnection, exceptions and alerts.
 */
namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 联机代理基类
    /// </summary>
    public class WSOnlineAgent
    {
        public static string DisConnectMsg = UFIDA_Retail_Business_Common.RES_STR_INFO_0016;
        public static string ExceptionMsg = UFIDA_Retail_Business_Common.RES_STR_INFO_0017;
        public static string AlertMsg = UFIDA_Retail_Business_Common.RES_STR_INFO_0018;
    }
}
