/*
 * Holds network helpers: a reachability check that runs ping through cmd.exe, and two pairs of
 * DataSet converters. GetBytesFromDataSet and GetDataSetFromBytes move a DataSet to and from
 * BinaryFormatter bytes and report exceptions through the ref error string instead of throwing.
 * EncodeDataSet wraps a DataSet's XML schema and data as Base64 text inside a WebSeriveResult
 * document. DecodeDataSet reverses that, so both must agree on the order of the child elements.
 */
namespace UFIDA.Retail.Utility {
public class NetworkUtility { 

	#region Methods

	public static bool Ping(string IPAddress) { 
		UFIDA.Retail.Utility.Tracer.WriteLine("正在检查指定的IP地址是否能够连接");
		// Host names that the Uri class cannot classify return false before any process starts.
		if (System.Uri.CheckHostName(IPAddress) == System.UriHostNameType.Unknown) {
			return false;
		}
		System.Diagnostics.Process p = new System.Diagnostics.Process();
		
		p.StartInfo.FileName = "cmd.exe";
		p.StartInfo.UseShellExecute = false;
		p.StartInfo.RedirectStandardInput = true;
		p.StartInfo.RedirectStandardOutput = true;
		p.StartInfo.RedirectStandardError = true;
		p.StartInfo.CreateNoWindow = true;
		p.Start();

		//默认Ping的等待时间为1000ms
		string pingTimeout = System.Configuration.ConfigurationManager.AppSettings["pingTimeout"];
		if (pingTimeout == null) { 
			pingTimeout = "1000";
		}
		// Sends one echo request and waits the configured number of milliseconds, e.g. a setting
		// of 500 with host srv01 gives ping -n 1 -w 500 srv01.
		string cmdInput = string.Format("ping -n 1 -w {0} {1}", pingTimeout, IPAddress);
		UFIDA.Retail.Utility.Tracer.WriteLine(string.Format("IP检查命令：{0}", cmdInput));

		p.StandardInput.WriteLine(cmdInput);
		// The exit command ends the shell after the ping, which lets ReadToEnd return instead of
		// waiting on an open cmd.exe.
		p.StandardInput.WriteLine("exit");
		string result = p.StandardOutput.ReadToEnd();
		UFIDA.Retail.Utility.Tracer.WriteLine(string.Format("IP检查结果：{0}", result));
		p.Close();

		// Success means the summary reports no loss, in either English or Chinese ping output; any
		// other text, including a timeout, returns false.
		return result.IndexOf("(0% loss)") != -1 || result.IndexOf("(0% 丢失)") != -1;
		
	}

	public static byte[] GetBytesFromDataSet(System.Data.DataSet dsResult, ref string strError) { 
		// A missing or empty first table returns null and leaves strError as it was.
		if (dsResult == null || dsResult.Tables.Count == 0 || dsResult.Tables[0].Rows.Count == 0) {
			return null;
		}

		byte[] bArray = null;

		System.IO.MemoryStream serStream = null;

		try { 
			// With the Binary remoting format, BinaryFormatter writes the table contents in binary
			// form rather than as embedded XML.
			dsResult.RemotingFormat = System.Data.SerializationFormat.Binary;
			serStream = new System.IO.MemoryStream();
			System.Runtime.Serialization.IFormatter srlFormat = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
			srlFormat.Serialize(serStream, dsResult);
			bArray = serStream.ToArray();
		} catch (System.Exception ex) { 
			strError = ex.ToString();
		} finally { 
			if (serStream != null) { 
				serStream.Close();
				serStream.Dispose();
			}
		}
		// Logged on every call that gets this far; after a successful serialization, strError
		// still holds the value it came in with.
		UFIDA.Retail.Utility.Tracer.WriteLine("nc返回结果集返回Byte数组集：" + strError);
		return bArray;
	} 

	public static System.Data.DataSet GetDataSetFromBytes(byte[] bArrayResult, ref string strError) { 
		if (bArrayResult == null || bArrayResult.Length == 0) {
			return null;
		}

		System.Data.DataSet dsResult = null;
		System.IO.MemoryStream serStream = null;
		try { 
			serStream = new System.IO.MemoryStream(bArrayResult);
			System.Runtime.Serialization.IFormatter srlFormat = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
			object o1 = srlFormat.Deserialize(serStream);
			// A payload that is not a DataSet fails this cast, which falls into the catch and
			// returns null with strError set.
			dsResult = (System.Data.DataSet)o1;
		} catch (System.Exception ex) { 
			strError = ex.ToString();
		} finally { 
			if (serStream != null) { 
				serStream.Close();
				serStream.Dispose();
			}
		}
		return dsResult;
	} 

	public static string EncodeDataSet(System.Data.DataSet ds, string strtime) { 

		System.Xml.XmlDocument doc = new System.Xml.XmlDocument();

		System.Xml.XmlElement root = doc.CreateElement("WebSeriveResult");
		System.Xml.XmlAttribute attr = root.OwnerDocument.CreateAttribute("Time");
		// A null or empty timestamp is replaced by the current local time in yyyy-MM-dd HH:mm:ss
		// form.
		if (string.IsNullOrEmpty(strtime)) { 
			attr.Value=System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
		} else { 
			attr.Value=strtime;
		}
		root.Attributes.Append(attr);
		doc.AppendChild(root);

		System.Xml.XmlElement eleSchema = doc.CreateElement("DataSetXmlSchema");
		// The schema and the data are stored as Base64 of their UTF-8 text, so their markup
		// travels as plain element text instead of nested XML.
		eleSchema.InnerText = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ds.GetXmlSchema()));
		root.AppendChild(eleSchema);

		System.Xml.XmlElement eleBody = doc.CreateElement("DataSetBody");
		eleBody.InnerText = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ds.GetXml()));
		root.AppendChild(eleBody);

		return doc.OuterXml;
	}

	public static string EncodeDataSet(System.Data.DataSet ds) { 

		System.Xml.XmlDocument doc = new System.Xml.XmlDocument();

		System.Xml.XmlElement root = doc.CreateElement("WebSeriveResult");
		doc.AppendChild(root);

		System.Xml.XmlElement eleSchema = doc.CreateElement("DataSetXmlSchema");
		eleSchema.InnerText = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ds.GetXmlSchema()));
		root.AppendChild(eleSchema);

		System.Xml.XmlElement eleBody = doc.CreateElement("DataSetBody");
		eleBody.InnerText = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ds.GetXml()));
		root.AppendChild(eleBody);

		return doc.OuterXml;
	}

	public static System.Data.DataSet DecodeDataSet(string text) { 

		System.Data.DataSet returnDataSet = new System.Data.DataSet();
		System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
		doc.XmlResolver = null;
		doc.LoadXml(text);
		// Children are read by position, schema first and body second, which matches the order
		// EncodeDataSet appends them.
		string schemaText = doc.DocumentElement.ChildNodes[0].InnerText;
		string bodyText = doc.DocumentElement.ChildNodes[1].InnerText;


        // The schema is loaded before the data so that columns keep their declared types instead
        // of being inferred from the XML.
        returnDataSet.ReadXmlSchema(new System.IO.StringReader(System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(schemaText))));
        returnDataSet.ReadXml(new System.IO.StringReader(System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(bodyText))));

		return returnDataSet;
	}
	#endregion Methods
}
}
