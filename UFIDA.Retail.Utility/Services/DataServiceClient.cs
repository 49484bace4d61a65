/*
 * Holds the store user id, fixed at construction, and a settable service URL.
 */
namespace UFIDA.Retail.Services.Client
{
    /// <summary>
    /// 云端门店的数据服务客户端：门店用户与总部 OnlineStore.asmx 的地址（AppConfig.LoadDataServiceSetting 设置）
    /// </summary>
    public class DataServiceClient
    {
        public DataServiceClient(string userId)
        {
            this.UserId = userId;
        }

        /// <summary>门店注册用户</summary>
        public string UserId { get; private set; }

        /// <summary>数据服务地址</summary>
        public string ServiceUrl { get; set; }
    }
}
