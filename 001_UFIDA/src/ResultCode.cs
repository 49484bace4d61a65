/// 
///ResultCode 的摘要说明
/// 
public class ResultCode
{
    /// <summary>
    /// Compared with response.Code throughout AlipayHandler's pay, refund, cancel and query
    /// handling.
    /// </summary>
    public const string SUCCESS = "10000";
    public const string INRROCESS = "10003";
    public const string FAIL = "40004";
    public ResultCode()
    {
    }
}
