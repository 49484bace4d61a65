/*
 * Builds a list of reference-data parsers from an XML template and runs a lookup key through them.
 * LoadParsers has to run first: it reads the root attributes and each Parsers/Parser element,
 * keeping only the entries that load. Parse then passes the stored connection string, template ID
 * and parent condition to each parser in turn. On the first success it merges the result's extra
 * tables into the detail table and marks the result as a single page.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Runtime.Remoting;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 参照解析器管理者
	/// </summary>
	public class  RefParserManager
	{
        /// <summary>
        /// 是否已经定义了解析器
        /// </summary>
		private bool _bParserDefined = false;
        /// <summary>
        /// 解析器集合
        /// </summary>
		private ArrayList _oParsers;
      
        /// <summary>
        /// 解析器对应的连接字符串
        /// </summary>
		private string _sConnStr;
        /// <summary>
        /// 模板名称
        /// </summary>
		private string _sTemplate;
        /// <summary>
        /// 父参照条件
        /// </summary>
        private string _ParentCondition;
        /// <summary>        
        /// 是否存在多选
        /// </summary>
        private int intMultiSelect;
        /// <summary>
        /// 模板编码
        /// </summary>
        private string _templateID;
        /// <summary>
        /// 构造函数
        /// </summary>
		public RefParserManager()
		{
		
		}

        /// <summary>
        /// 获取:是否多选
        /// </summary>
        public int MultiSelect
        {
            get { return intMultiSelect; }
        }
        /// <summary>
        /// 获取 设置参照模板名称
        /// </summary>
		public string TemplateName
		{
			get { return _sTemplate; }
			set	{ _sTemplate = value;}
		}
        /// <summary>
        /// 设置参照数据连接字符串
        /// </summary> 
		public string ConnectString
		{
			get { return _sConnStr; }
			set { _sConnStr = value; }
		}
        /// <summary>
        /// 获取:模板编码
        /// </summary>
        public string TemplateID
        {
            get { return _templateID; }
            set { _templateID = value; }
        }
        /// <summary>
		/// 获取解析器集合
		/// </summary>	
		public ArrayList PaserCollection
		{
			get { return _oParsers; }
		}
        /// <summary>
        /// 是否定义了解析器
        /// </summary>
		public bool IsParserDefined
		{
			get { return _bParserDefined;}
		}
        /// <summary>
        /// 获取或设置父参照条件
        /// </summary>
        public string ParentCondition
        {
            get { return _ParentCondition; }
            set { _ParentCondition = value; }
        }
		/// <summary>
		/// Parsers are tried in list order and the first whose DoParse returns true wins. If none
		/// succeeds, the result is false and sError holds whatever the last attempted parser
		/// reported.
		/// </summary>
		public bool Parse(string sKey,out DataSet oData,out string sError)
		{
			bool bRet = false;
			sError = null;
			oData = null;
			
			if (sKey == null ||sKey.Length<=0)
			{
				sError = UFIDA_Retail_Components.RES_STR_INFO_0162; // 参照查询条件无效!
				return bRet;
			}

			if (_oParsers.Count <= 0)
			{
				sError = UFIDA_Retail_Components.RES_STR_INFO_0163; // 参照解析器未定义!
				return bRet;
			}

			foreach (RefParser oP in _oParsers)
			{
				if (oP.Parser != null)
				{
					//根据当前设置来解析
					oP.Parser.ConnectString = _sConnStr;

                    oP.Parser.TemplateID = TemplateID;
                    oP.Parser.ParentCondition = ParentCondition;
					if (oP.Parser.DoParse(sKey,out oData,out sError))
					{
						bRet = FillData(oData,out sError);
						break;
					}
				}
			}

			return bRet;

		}
		/// <summary>
		/// Copies the first row of every non-detail table into the first row of the detail table,
		/// adding any column the detail table lacks; a same-named column overwrites the detail
		/// value. For example, Price 5 in row 0 of another table gives detail row 0 Price 5. An
		/// empty table makes the row 0 access throw, so the catch returns false with the exception
		/// message.
		/// </summary>
		private bool FillData(DataSet DataSource,out string sError)
		{
			bool bRet = false;
			sError = "";
			// Without a detail table there is nothing to merge into, so false is returned with an
			// empty error.
			if (DataSource == null ||DataSource.Tables.Count <=0 || !DataSource.Tables.Contains(ApplicationConstraints.DetailTableName))
				return bRet;
         
			try
			{
				DataTable primaryTable = DataSource.Tables[ApplicationConstraints.DetailTableName];
				foreach (DataTable dtable in DataSource.Tables)
				{
					if (!dtable.TableName.Equals(primaryTable.TableName))
					{
						foreach (DataColumn dclm in dtable.Columns)
						{
							if (!primaryTable.Columns.Contains(dclm.ColumnName))
								primaryTable.Columns.Add(new DataColumn(dclm.ColumnName, dclm.DataType));
							primaryTable.Rows[0][dclm.ColumnName] = dtable.Rows[0][dclm.ColumnName];
						}
					}
				}
                // Any paging properties the parser set are replaced, and TotalRecord counts all
                // detail rows.
                DataSource.ExtendedProperties.Clear();
                DataSource.ExtendedProperties.Add("TotalPage", "1");
                DataSource.ExtendedProperties.Add("PageNum", "1");
                DataSource.ExtendedProperties.Add("TotalRecord", primaryTable.Rows.Count.ToString());
				bRet = true;
			}
			catch(Exception ex)
			{
				sError = ex.Message;
			}

			return bRet;
		}

		/// <summary>
		/// The root element supplies the template name and the multi-select flag. Repeated calls
		/// append to the same list, and once IsParserDefined is true it stays true.
		/// </summary>
		public void LoadParsers(XmlDocument xmlDoc)
		{
			if (xmlDoc == null) return;
            _sTemplate = xmlDoc.DocumentElement.GetAttribute("DataSourceLink");
            intMultiSelect = Tools.GetIntColumnValue(xmlDoc.DocumentElement.GetAttribute("MultiSelect"));
			XmlNodeList nodes = xmlDoc.DocumentElement.SelectNodes("Parsers/Parser");
			if (nodes == null) {
				return;
			}
			if (_oParsers == null) {
				_oParsers = new ArrayList();
			}
			foreach(XmlNode item in nodes)
			{
				XmlElement xe = item as XmlElement;
				RefParser temp = LoadParser(xe);
				if(temp.Enabled)
				{
					_oParsers.Add(temp);
				}
			}
			if (_oParsers.Count>0)
			{
				_bParserDefined = true;
			}
		}

		/// <summary>
		/// Builds a RefParser from one element's attributes and decides whether it is usable. An
		/// unusable entry comes back disabled, typed unknown and without a parser object, and
		/// LoadParsers discards it.
		/// </summary>
		private RefParser LoadParser(XmlElement xe)
		{
			RefParser p = new RefParser();
			// Lowercased so the type comparisons below match regardless of case.
			p.ParserType = xe.GetAttribute("Type").Trim().ToLower();
			p.Target = xe.GetAttribute("Target").Trim();
			p.Name = xe.GetAttribute("Name").Trim();
			p.TypeName = xe.GetAttribute("TypeName").Trim();
			p.Cached = "true,1,是".IndexOf(xe.GetAttribute("Cached").Trim().ToLower())<0?false:true;

			bool bLoaded = true;
			// Target is a file path relative to the application base directory, and TypeName is
			// the class to create. A missing file, a load error, or a type that does not implement
			// IRefParser leaves the entry unloaded.
			if ("assembly".Equals(p.ParserType))//检查指定的动态库中是否存在这个解析器
			{
				bLoaded = false;
				string tempFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p.Target);
				if ( File.Exists(tempFile) )
				{
					try
					{
						ObjectHandle oh = Activator.CreateInstanceFrom(tempFile, p.TypeName);
						p.Parser = (IRefParser)oh.Unwrap();
					}
					catch(Exception ex)
					{
						Logger.WriteLine( ex.Message );
						p.Parser = null;
					}
					bLoaded = p.Parser != null;
				}
			}
			else if ("sql".Equals(p.ParserType))
			{
				// A sql parser needs a non-empty Target, while any other type is accepted as
				// loaded.
				if ("".Equals(p.Target))
				{
					bLoaded = false;
				}
			}
			if (bLoaded)
			{
				p.Enabled = true;//标记为已经成功加载
				return p;
			}
			p.Cached = false;
			p.Enabled = false;
			p.ParserType = "unknown";
			p.Parser = null;
			return p;
		}
	}
}
