/*
 * Store web-service proxy whose requests use HTTP/1.0 with keep-alive off, so no connection is
 * reused between calls.
 */
using System.Net;

public class WSStore : localhost.StoreWebService
{
    protected override WebRequest GetWebRequest(System.Uri uri)
    {
        HttpWebRequest httpWebRequest = (HttpWebRequest)base.GetWebRequest(uri);
        httpWebRequest.KeepAlive = false;
        httpWebRequest.ProtocolVersion = HttpVersion.Version10;
        return httpWebRequest;
    }
}
