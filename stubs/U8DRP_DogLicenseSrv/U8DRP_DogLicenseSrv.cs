// Stand-in for the client of the licence server's web service (<server>/DRPWebService/U8DRP_DogLicenseSrv.asmx).
// The licence server can't be had: every request is refused, so no licence or bar code is ever granted.
using System.Net;

namespace U8DRP_DogLicenseSrv
{
    public class U8DRP_DogLicenseSrv
    {
        public string Url { get; set; }

        public int Timeout { get; set; }

        public string GetLicense(string request, string dataSign)
        {
            throw Refused();
        }

        public string GetBarCode(string request, string dataSign)
        {
            throw Refused();
        }

        WebException Refused()
        {
            return new WebException("许可服务拒绝了请求：" + Url, WebExceptionStatus.ConnectFailure);
        }
    }
}
