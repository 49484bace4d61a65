/*
 * Part of VIPPointHandler: reads the mapping of VIP customer user-defined fields to their back-end
 * names, and pulls one filter value out of a query XML.
 */
using System.Data;
using System.Xml;
using Newtonsoft.Json;
using System.Collections;
using UFIDA.Retail.BackendSystem;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;
public partial class VIPPointHandler : WebServiceHandlerBase
{
    public delegate void VIPPointDelegate(string fchrStoreDefineID, DataSet vipset);
    /// <summary>
    /// Returns null when no VIP customer row has a non-empty fchrYLUserDef; otherwise it maps
    /// fchrDicDbName to fchrYLUserDef, and a repeated fchrDicDbName makes Hashtable.Add throw.
    /// </summary>
    private Hashtable getUserDefChange()
    {
        Hashtable ht = null;
        string sql = "select fchrDicDbName,fchrYLUserDef from RM_UserDef_Base with(nolock) " +
            " where fchrclass='VIP客户' and  fchrYLUserDef is not null and fchrYLUserDef<>''";
        DataSet dt = DatabaseUtility.ExecuteDataSet(sql);
        if (dt != null && dt.Tables.Count > 0 && dt.Tables[0].Rows.Count > 0)
        {
            ht = new Hashtable();
            for (int i = 0; i < dt.Tables[0].Rows.Count; i++)
            {
                ht.Add(dt.Tables[0].Rows[i]["fchrDicDbName"].ToString(), dt.Tables[0].Rows[i]["fchrYLUserDef"].ToString());
            }
        }
        return ht;
    }
    /// <summary>
    /// Returns the Value of the first MyFilter element whose Field equals the name, or null if none
    /// matches; a MyFilter without a Field or Value attribute throws.
    /// </summary>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        doc.LoadXml(queryXml);
        XmlNodeList nodes = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in nodes)
        {
            if (node.Attributes["Field"].Value == filedName)
            {
                return node.Attributes["Value"].Value;
            }
        }
        return null;
    }
}
