/// <summary>
/// Contract for agents that query a back-end system for customer credit and voucher confirmation
/// and upload POS data to it.
/// </summary>
public interface IOweCustomerAgent
{
    bool IsUpdate
    {
        get;
        set;
    }
    string GetCreditValue(string inXml);
    string UpdateRelations(string relationXml);
    string CreateBackQueryXml(string inXml);
    string GetResultFromBack(string queryXml, ref string error, ref string errorText);
    string ParseResultXml(string outXml, ref string error, ref string errorText);
    int QueryStatus(string queryXml, ref string message);
}
