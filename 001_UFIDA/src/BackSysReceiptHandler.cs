/*
 * Turns a query XML of MyFilter elements into a call to the s_U8RM_QueryReceipts stored procedure
 * and returns the resulting DataSet as text from NetworkUtility.EncodeDataSet. GetResult reads
 * each field with GetQueryFieldValue, quotes it with EscapeSqlValue and runs the command through
 * DatabaseUtility. The result is kept in the dsStoreStocks field, which each call overwrites.
 */
using UFIDA.Retail.Utility;
public class BackSysReceiptHandler : WebServiceHandlerBase { 
	private System.Data.DataSet dsStoreStocks; 

	public override string GetResult(string queryXml) { 

		string fdtmBeginDate = this.GetQueryFieldValue(queryXml, "fdtmBeginDate");
		string fdtmEndDate = this.GetQueryFieldValue(queryXml, "fdtmEndDate");
		string fchrBeginReceiptNo = this.GetQueryFieldValue(queryXml, "fchrBeginReceiptNo");
		string fchrEndReceiptNo = this.GetQueryFieldValue(queryXml, "fchrEndReceiptNo");
		string fchrReceipitNo = this.GetQueryFieldValue(queryXml, "fchrReceipitNo");
		string fchrItemID = this.GetQueryFieldValue(queryXml, "fchrItemID");
		string fchrAnalysis1 = this.GetQueryFieldValue(queryXml, "fchrAnalysis1");
		string fchrAnalysis2 = this.GetQueryFieldValue(queryXml, "fchrAnalysis2");
		string fchrYear = this.GetQueryFieldValue(queryXml, "fchrYear");
		string fchrSeason = this.GetQueryFieldValue(queryXml, "fchrSeason");
		string fchrWarehouseID = this.GetQueryFieldValue(queryXml, "fchrWarehouseID");
		// Each value sits inside single quotes in the command text. A field missing from the query
		// comes back null, and string.Format renders null as an empty string, so that parameter
		// becomes ''.
		string sql = string.Format("exec s_U8RM_QueryReceipts @fdtmBeginDate='{0}',@fdtmEndDate='{1}',@fchrBeginReceiptNo='{2}',@fchrEndReceiptNo='{3}',@fchrWarehouseID='{4}',@fchrItemID='{5}',@fchrAnalysis1='{6}',@fchrAnalysis2='{7}',@fchrYear='{8}',@fchrSeason='{9}',@fchrWID='{10}',@fchrReceipitNo='{11}'", EscapeSqlValue(fdtmBeginDate), EscapeSqlValue(fdtmEndDate), EscapeSqlValue(fchrBeginReceiptNo), EscapeSqlValue(fchrEndReceiptNo), EscapeSqlValue(fchrWarehouseID), EscapeSqlValue(fchrItemID), EscapeSqlValue(fchrAnalysis1), EscapeSqlValue(fchrAnalysis2), EscapeSqlValue(fchrYear), EscapeSqlValue(fchrSeason), null, EscapeSqlValue(fchrReceipitNo));

		//获取卖场库存状况数据集
		try {
			this.dsStoreStocks = DatabaseUtility.ExecuteDataSet(sql);
		} catch (System.Exception ex) {
			UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
			// A database failure is logged and returns null, which differs from the empty string
			// returned below when no DataSet came back.
			return null;
		}

		string resultString;

		if (this.dsStoreStocks != null) {
			resultString = NetworkUtility.EncodeDataSet(this.dsStoreStocks);
		} else {
			resultString = "";
		}

		return resultString; 
	}

	/// <summary>
	/// Doubles every single quote so the value stays inside its quoted literal, e.g. it's becomes
	/// it''s; null passes through unchanged.
	/// </summary>
	private static string EscapeSqlValue(string value) {
		return value == null ? null : value.Replace("'", "''");
	}

	/// <summary>
	/// Parses the whole query again on each call and returns the Value of the first MyFilter whose
	/// Field equals the name, or null if none matches. A MyFilter without a Field attribute throws
	/// NullReferenceException.
	/// </summary>
	private string GetQueryFieldValue(string queryXml, string filedName) { 
		System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
		doc.XmlResolver = null;
		doc.LoadXml(queryXml);

		System.Xml.XmlNodeList myFilterNodeList = doc.GetElementsByTagName("MyFilter");
		foreach (System.Xml.XmlNode node in myFilterNodeList) {
			if (node.Attributes["Field"].Value == filedName) { 
			return node.Attributes["Value"].Value;
			}
		}

		return null;
	}
}
