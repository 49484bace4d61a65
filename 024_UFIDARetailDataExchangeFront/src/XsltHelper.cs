/*
 * Applies XSLT stylesheets to XML given as a string, a DataSet or any XPath-navigable source, and
 * returns the result as a UTF-8 string or as a memory stream rewound to its start. Every overload
 * ends in TransStreamformData, which compiles each stylesheet once and keeps it in a static table
 * that all callers share under a lock.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.Collections;
using System.Data;

namespace UFIDA.Retail.DataExchange.Front
{
	public class XsltHelper
	{
		/// <summary>
		/// 静态对象,保存
		/// </summary>
		private static Hashtable htXsltStyle = new Hashtable();

		/// <summary>
		/// XsltProcessing
		/// </summary>
		/// <param name="input">传入串</param>
		/// <param name="styleFile">xslt文件名</param>
		/// <returns></returns>
		public static string TransformData(string input, string xsltFile, Hashtable htParam)
		{	
			XmlDocument xmlData = new XmlDocument();
			// With the resolver cleared, external resources referenced by the input are not
			// fetched while parsing.
			xmlData.XmlResolver = null;
			xmlData.LoadXml(input);

			return TransformData(xmlData, xsltFile, htParam);	
		}

		/// <summary>
		/// XsltProcessing
		/// </summary>
		/// <param name="input">传入串</param>
		/// <param name="input">传入串,解析出来生成xml的file,单表的</param>
		/// <param name="styleFile">xslt文件名</param>
		/// <returns></returns>
		public static string TransformData(DataSet input, string xsltFile, Hashtable htParam)
		{
			// With IgnoreCaption set to the exact text true, every column name is lowercased in
			// place, so the caller's DataSet changes and stylesheets must match lowercase element
			// names.
			if (htParam.Contains("IgnoreCaption")  && htParam["IgnoreCaption"].ToString() == "true")
			{
				for (int i = 0; i < input.Tables.Count; i++)
				{
					for (int j = 0; j < input.Tables[i].Columns.Count; j++)
					{
						input.Tables[i].Columns[j].ColumnName = input.Tables[i].Columns[j].ColumnName.ToLower();
					}
				}
			}
			XmlDataDocument xmlData = new XmlDataDocument(input);

			return TransformData(xmlData, xsltFile, htParam);	
		}
		/// <summary>
		/// XsltProcessing
		/// </summary>
		/// <param name="input">传入串</param>
		/// <param name="styleFile">xslt文件名</param>
		/// <returns></returns>
		public static string TransformData(IXPathNavigable input, string xsltFile, Hashtable htParam)
		{
			Stream htm =null;//存储XMLHTTP返回串			
			StreamReader sStreamReader=null;//流读取器

			string strResult = string.Empty;

			try
			{				
				htm = TransStreamformData(input, xsltFile, htParam);
				if (htm != null)
				{
					// The output is decoded as UTF-8; the reader and the stream are both closed
					// here, so callers of this overload have nothing left to dispose.
					sStreamReader = new StreamReader(htm,Encoding.UTF8);
					strResult = sStreamReader.ReadToEnd();
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			finally
			{
				if (sStreamReader != null) sStreamReader.Close();
				if (htm != null) htm.Close();
				input = null;
			}

			return strResult;	
		}

		/// <summary>
		/// XsltProcessing
		/// </summary>
		/// <param name="input">传入串</param>
		/// <param name="input">传入串,解析出来生成xml的file,单表的</param>
		/// <param name="styleFile">xslt文件名</param>
		/// <returns></returns>
		public static Stream TransStreamformData(string input, string xsltFile, Hashtable htParam)
		{
			XmlDocument xmlData = new XmlDocument();
			xmlData.XmlResolver = null;
			xmlData.LoadXml(input);

			return TransStreamformData(xmlData, xsltFile, htParam);	
		}

		/// <summary>
		/// XsltProcessing
		/// </summary>
		/// <param name="input">传入串</param>
		/// <param name="input">传入串,解析出来生成xml的file,单表的</param>
		/// <param name="styleFile">xslt文件名</param>
		/// <returns></returns>
		public static Stream TransStreamformData(IXPathNavigable input, string xsltFile, Hashtable htParam)
		{
			XsltArgumentList argList = null;
			MemoryStream outXMLStr = null;
			XslCompiledTransform transObj = null;

			// The trimmed, lowercased path serves as both the cache key and the file loaded, so
			// e.g. " Report.XSLT" and "report.xslt" share one compiled transform.
			xsltFile= xsltFile.Trim().ToLower();
			if (htParam != null)
			{
				argList = new XsltArgumentList();
				foreach(object k in htParam.Keys)
				{
					// Each entry becomes a parameter in the empty namespace, and its value is
					// passed as the entry's ToString text.
					argList.AddParam(k.ToString(),"",htParam[k].ToString());
				}
			}

			try
			{
				lock (htXsltStyle.SyncRoot)
				{
					// Lookup and insert happen under one lock, so two threads cannot both compile
					// and add the same key, which Hashtable.Add would reject.
					if (htXsltStyle.ContainsKey(xsltFile))
					{
						transObj = htXsltStyle[xsltFile] as XslCompiledTransform;
					}
					else
					{
						transObj = new XslCompiledTransform();
                        // Compiled with the document() function and embedded scripts enabled.
                        XsltSettings settings = new XsltSettings(true, true);
                        transObj.Load(xsltFile, settings, null);
						htXsltStyle.Add(xsltFile,transObj);
					}
				}

				outXMLStr= new MemoryStream();
				transObj.Transform(input,argList,outXMLStr);
				// Rewound so readers start at the first byte; the caller owns the returned stream
				// and must close it.
				outXMLStr.Seek(0,System.IO.SeekOrigin.Begin);
			}
			catch (Exception ex)
			{
				throw ex;
			}

			return outXMLStr;	
		}
	}
}
