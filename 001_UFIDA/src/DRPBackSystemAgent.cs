public class DRPBackSystemAgent : BackSystemAgent { 
	public override System.Data.DataSet GetStoreStocks(StoreStocksBackSystemArgs args) { 
		string serviceUrl = GetServiceUrl();
		string queryXml = GetQueryXml(args);
		// A failed web service call is rethrown as a plain Exception carrying the original
		// message.
		string resultXml = this.Query(serviceUrl, queryXml);
		System.Data.DataSet returnDataSet = this.GetStoreStocksDataSet(resultXml);

		return returnDataSet;
	}

	private string Query(string serviceUrl, string queryXml) { 

		UFIDA.Retail.Utility.Tracer.WriteLine("开始从分销系统查询库存...");
		UFIDA.Retail.Utility.Tracer.WriteLine("分销服务地址：" + serviceUrl);
		UFIDA.Retail.Utility.Tracer.WriteLine("查询XML：" + queryXml);

		DrpStocksWebservices.IECHService webservice = new DrpStocksWebservices.IECHService();
		// The timeout is in milliseconds, so 30 seconds.
		webservice.Timeout = 30000;
		webservice.Url = serviceUrl;

		try { 
			string result = webservice.TemplateGetXML(queryXml);

			UFIDA.Retail.Utility.Tracer.WriteLine("从分销系统查询库存完成。");
			UFIDA.Retail.Utility.Tracer.WriteLine(result);

			return result;
		} catch (System.Exception exp) { 
			UFIDA.Retail.Utility.Tracer.WriteLine("从分销系统查询库存失败：" + exp.Message);
			throw new System.Exception("从分销查询库存失败：" + exp.Message);
		}
	}

	private System.Data.DataSet GetStoreStocksDataSet(string resultXml) { 

		// Rows are added to the first table of the shared stock schema, so only columns that exist
		// there are filled.
		System.Data.DataSet returnDS = StoreStocksWebServiceHandlerHelper.GetStoreStocksSchemaDataSet();
		System.Data.DataTable returnTable = returnDS.Tables[0];

		System.Xml.XmlDocument resultDoc = new System.Xml.XmlDocument();
		resultDoc.XmlResolver = null;
		resultDoc.LoadXml(resultXml);

		System.Xml.XmlNodeList rowNodes = resultDoc.SelectNodes("//Row");

		foreach (System.Xml.XmlNode rowNode in rowNodes) { 
			System.Data.DataRow newRow = returnTable.NewRow();
		  
			foreach (System.Xml.XmlNode filterNode in rowNode.ChildNodes) { 
				string columnName = filterNode.Name;
				// Each child of a Row has to carry a Value attribute; empty values are skipped and
				// the column keeps its default.
				string columnValue = filterNode.Attributes["Value"].Value;
				if (columnValue == string.Empty) { 
				continue;
				}

				if (returnTable.Columns.Contains(columnName)) {
				newRow[columnName] = columnValue;
				}
			}
			returnTable.Rows.Add(newRow);
		}

		return returnDS;
	}

	private string GetQueryXml(StoreStocksBackSystemArgs args) { 

		//Args ItemIDs、OrgID等： a,b,c
		//XmlString ItemIDs、ReceiptCode等: &#39;a&#39;,&#39;b&#39;,&#39;c&#39;
		string ItemIDs = "&#39;" + args.ItemIDs.Replace(",", "&#39;,&#39;") + "&#39;";
		string AdjacentStoreIDs = "&#39;" + args.AdjacentStoreIDs.Replace(",", "&#39;,&#39;") + "&#39;";

        string queryXml =
            @"<DRPServices><Service><Settings><Username Value=''/><Password Value=''/></Settings><RefData><Data FunctionNO='getItemBalanceForRetailMult'  BaseDataTargetOrgID='{0}'><Row Filter='ItemID' Value='({1})'/><Row Filter='WarehouseID' Value='({2})'/><Row Filter='isZero' Value='({3})'/></Data></RefData></Service></DRPServices>";
		
		// Values are inserted without XML escaping, so a quote or an & in OrgID or in an ID breaks
		// the document.
		queryXml = string.Format(queryXml, args.OrgID, ItemIDs, AdjacentStoreIDs, args.ShowQuantityIsZero);

		return queryXml;
	}

	private string GetServiceUrl() { 

		string serverName = GetServerName();
		string serviceUrl = string.Format("{0}/DRPWebService/U8DRP_IExchange.asmx", serverName);
		if (!serviceUrl.StartsWith("http://")) { 
		serviceUrl = "http://" + serviceUrl;
		}
		return serviceUrl;
	}

	private string GetServerName() { 
		string sql = "select value from connparam where id='9B06A7F7-E663-4E49-B74E-3D9A27B690FC' and name='ServerName'";
		// The connparam row with this fixed id holds the distribution server's host, optionally
		// with a port.
		string serverName = DatabaseUtility.ExecuteScalar(sql, false);
		return serverName;
	}
}
