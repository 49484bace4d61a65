/// <summary>
/// Base for handlers that turn a query XML string into a result string.
/// </summary>
public abstract class WebServiceHandlerBase { 
	public abstract string GetResult(string queryXml);
} 
