using System.Net;
using UFIDA.Retail.Common;
using UFIDA.Retail.WebServiceAgent.Online;

namespace UFIDA.Retail.WebServiceAgent
{
    /// <summary>
    /// The head office's online service at the address the store's settings give
    /// (http://webServerAddress:webServerPort/DataExchangeWsNew/OnlineStore.asmx), through the
    /// proxy credentials the settings hold.
    /// </summary>
    public class WSOnline : OnlineStoreWS
    {
        public WSOnline()
        {
            AppConfig config = AppConfig.Instance;
            this.Url = string.Format("{0}/DataExchangeWsNew/OnlineStore.asmx", config.RemoteServer);
            if (config.NetworkCredentialEnabled)
            {
                this.Proxy = WebRequest.DefaultWebProxy;
                this.Proxy.Credentials = new NetworkCredential(config.NetworkCredentialUserName, config.NetworkCredentialPassword, config.NetworkCredentialDomain);
            }
        }
    }
}
