/// NoneWebServiceHandler 的摘要说明
public class NoneWebServiceHandler : WebServiceHandlerBase
{
    public NoneWebServiceHandler()
    {
    }

    public override string GetResult(string queryXml)
    {
        // Ignores the query and always returns an empty string.
        return string.Empty;
    }
}
