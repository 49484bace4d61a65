// Stand-in for the client of the ERP's login service (http://<server>/U8Application/u8ccloginservice.asmx).
// The ERP can't be had here: each call answers, through its error argument, that the service is not
// reachable, and returns no data.
using System.Web.Services.Protocols;

public class U8CCLoginService : SoapHttpClientProtocol
{
    string Unavailable()
    {
        return "无法连接U8登录服务：" + Url;
    }

    public void GetAccDataSources(string server, ref string result, ref string error)
    {
        error = Unavailable();
    }

    public void GetEAILoginInfo(ref string result, ref string error)
    {
        error = Unavailable();
    }

    public void SetEAILoginInfo(string server, string user, string password, string dataSource, ref string error)
    {
        error = Unavailable();
    }

    public void RegisterAcc(string sysCode, string sysName, string dataSource, string server, string accCode, string accName, ref string outputxml, ref string error)
    {
        error = Unavailable();
    }
}
