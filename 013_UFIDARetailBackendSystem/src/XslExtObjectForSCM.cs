/*
 * Translates between retail-side GUID IDs and supply-chain codes for one account over a single
 * SqlConnection that Init opens and Release closes. The ID and code lookups first read the
 * InterconvertList mapping table, keyed by account, record name and sometimes an extra condition.
 * On a miss they query the source table with a C_SQL_ template, or generate a GUID-shaped ID, and
 * insert the pair so later calls hit the mapping. U8SCMCode2RMID and RMID2U8SCMCode are an inverse
 * pair that pack a code into a braced GUID-format string and unpack it again.
 */
using System;
using System.Linq;
using System.Text;
using System.Data.SqlClient;

namespace UFIDA.Retail.BackendSystem
{
	/// <summary>
	/// 帐套转换扩展对象
	/// </summary>
	public class XslExtObjectForSCM
	{
		/// <summary>
		/// These source-table queries run when InterconvertList has no mapping yet. Every template
		/// with placeholders takes the account ID as {0}. {1} and {2} hold the key being translated
		/// and, for some templates, a second key such as customer, defining item, source or model.
		/// </summary>
		private const string C_SQL_GetInventoryID = "select fchrItemID from item with(nolock) where fchrAccountID='{0}' and fchrItemCode='{1}'";
		private const string C_SQL_GetBomID = "select fchrBomID from Bom with(nolock) where fchrAccountID='{0}' and fchrBomCode='{1}'";
		/// <summary>
		/// Asks the server for a fresh GUID, so each BOM detail code that is not yet mapped
		/// receives a new ID.
		/// </summary>
		private const string C_SQL_GetBomDetailID = "select newid()";
		private const string C_SQL_GetPositionID = "select fchrPosID from Position with(nolock) where fchrAccountID='{0}' and fchrPosCode='{1}'";
		private const string C_SQL_GetInvPositionID = "select fchrItemImagePosID from ItemImagePosition with(nolock) where fchrAccountID='{0}' and fchrPosID='{1}' and fchrItemID='{2}'";
		private const string C_SQL_GetInventoryCode = "select fchrItemCode from item with(nolock) where fchrAccountID='{0}' and fchrItemID='{1}'";
		private const string C_SQL_GetUnitID = "select fchrUnitID from unit with(nolock) where fchrAccountID='{0}' and fchrUnitCode='{1}'";
		private const string C_SQL_GetAreaID = "select fchrAreaID from Area with(nolock) where fchrAccountID='{0}' and fchrArea='{1}'";
		private const string C_SQL_GetAddressID = "select fchrAddressID from customerreceiveaddress with(nolock) where fchrAccountID='{0}' and fchrAddressCode='{1}'";
		private const string C_SQL_GetAddressID2 = "select fchrAddressID from customerreceiveaddress with(nolock) where fchrAccountID='{0}' and fchrCustomerId='{1}' and fchrAddressCode='{2}'";
		private const string C_SQL_GetUnitCode = "select fchrUnitCode from unit with(nolock) where fchrAccountID='{0}' and fchrUnitID='{1}'";
		private const string C_SQL_GetInventoryTypeID = "select fchritemtypeid from itemtype with(nolock) where fchrAccountID='{0}' and fchritemtype='{1}'";
		private const string C_SQL_GetInventoryTypeCode = "select fchritemtype from itemtype with(nolock) where fchrAccountID='{0}' and fchritemtypeid='{1}'";
		private const string C_SQL_GetCustomerID = "select fchrCustomerID from customer with(nolock) where fchrAccountID='{0}' and fchrCustomer='{1}'";
		private const string C_SQL_GetDepartmentID = "select fchrDepartmentID from department with(nolock) where fchrAccountID='{0}' and fchrDepartment='{1}'";
		private const string C_SQL_GetExpresscoID = "select fchrExpresscoID from eb_expressco with(nolock) where fchrAccountID='{0}' and fchrcExpressCoCode='{1}'";
		private const string C_SQL_GetWarehouseID = "select fchrWarehouseID from warehouse with(nolock) where fchrAccountID='{0}' and fchrWhCode='{1}'";
		private const string C_SQL_GetWhCode = "select fchrWhCode from warehouse with(nolock) where fchrAccountID='{0}' and fchrWarehouseID='{1}'";
		private const string C_SQL_GetEmployeeID = "select fchrEmployeeID from Employee with(nolock) where fchrAccountID='{0}' and fchrEmployeeCode='{1}' and fintSource='{2}'";
		/// <summary>
		/// {2} is inserted without quotes, so it expects a number; GetEmployeeCode passes 2.
		/// </summary>
		private const string C_SQL_GetEmployeeCode = "select fchrEmployeeCode from Employee with(nolock) where fchrAccountID='{0}' and fchrEmployeeID='{1}' and fintSource={2}";
		private const string C_SQL_GetReasonID = "select fchrBackID from backnotes with(nolock) where fchrAccountID='{0}' and fchrBackCode='{1}'";
		private const string C_SQL_GetReasonCode = "select fchrBackCode from backnotes with(nolock) where fchrAccountID='{0}' and fchrBackID='{1}'";
		private const string C_SQL_GetSettlementID = "select fchrSettleID from settlestyle with(nolock) where fchrAccountID='{0}' and fchrSettleCode='{1}'";
		private const string C_SQL_GetSaleTypeID = "select fchrSaleTypeID from saleType with(nolock) where fchrAccountID='{0}' and fchrSaleTypeCode='{1}' and fintModel={2}";
		private const string C_SQL_GetUserDefID = "select fchrDefItemID from UserDef with(nolock) where fchrAccountID='{0}' and fchrDefItemCode='{1}'";
		private const string C_SQL_GetUserDefValID = "select fchrValueID from UserDefValues with(nolock) where fchrAccountID='{0}' and fchrValueName='{1}' and fchrDefItemID='{2}'";
		private const string C_SQL_GetReceiveSendTypeID = "select fchrRSTypeID from ReceiveSendType with(nolock) where fchrAccountID='{0}' and fchrRSTypeCode='{1}'";
		private const string C_SQL_GetReceiveSendTypeCode = "select fchrRSTypeCode from ReceiveSendType with(nolock) where fchrAccountID='{0}' and fchrRSTypeID='{1}'";
		private const string C_SQL_GetEinvoiceOrgID = "select fchrEinvoiceOrgID from EinvoiceOrg with(nolock) where fchrAccountID='{0}' and fchrU8Code='{1}'";
		//数据库连接字符串
		private string _connectionstring = null;
		//数据库连接对象
		private SqlConnection _connectionobject = null;

		#region 构造函数
		/// <summary>
		/// 默认构造函数
		/// </summary>
		public XslExtObjectForSCM()
		{
		}
		#endregion

		#region 获取商品自定义扩展项
		/// <summary>
		/// 获取商品自定义扩展项
		/// </summary>
		/// <param name="fchrAccountID"></param>
		/// <param name="item"></param>
		/// <returns></returns>
		public string GetItemExdefine(string fchrAccountID, string item)
		{
			// Builds a column name by prefixing 'cidefine' to the user-defined item configured for
			// the product class, for this account and the dictionary name in item. ExecuteScalar
			// returns only the first row's value.
			string strCmd = string.Format("select 'cidefine' +  fchrU8UserDef   from RM_UserDef_Base where fchrClass ='商品' and fchrItemcn like '%扩展自定义项%'\tand isnull(fchrU8UserDef,'') <> '' \t and fchrAccountID = '{0}' and fchrDicDbName ='{1}'", ToSqlText(fchrAccountID), ToSqlText(item));
			SqlCommand selectCd = new SqlCommand(strCmd, _connectionobject);
			object objT = selectCd.ExecuteScalar();
			selectCd.Dispose();

			// When no row matches, ExecuteScalar returns null, which becomes an empty string here.
			if (objT == null) objT = "";

			return objT.ToString();
		}
		#endregion

		#region 获取单品主计量转换率
		/// <summary>
		/// 获取单品主计量转换率
		/// </summary>
		/// <param name="fchrAccountID"></param>
		/// <param name="itemID"></param>
		/// <returns></returns>
		public string GetItemUnitRate(string fchrAccountID, string itemID)
		{
			// ISNULL turns a stored null rate into 1, and a missing main-unit row is mapped to "1"
			// below, so callers get "1" in both cases.
			string strCmd = string.Format("SELECT TOP 1 ISNULL(flotRate,1) AS flotRate FROM ItemUnit with(nolock)  WHERE fchrAccountID='{0}' AND fchrItemID='{1}' AND fbitMain=1", ToSqlText(fchrAccountID), ToSqlText(itemID));
			SqlCommand selectCd = new SqlCommand(strCmd, _connectionobject);
			object objT = selectCd.ExecuteScalar();
			selectCd.Dispose();

			if (objT == null) objT = "1";

			return objT.ToString();
		}
		#endregion

		#region 根据客户编码获取客户名称
		/// <summary>
		/// 根据客户编码获取客户名称
		/// </summary>
		/// <param name="fchrAccountID"></param>
		/// <param name="code"></param>
		/// <returns></returns>
		public string GetCustomerNameByCode(string fchrAccountID, string code)
		{
			// Looks the customer up by code within the account; an unknown code returns an empty
			// string.
			string strCmd = string.Format("SELECT fchrCustomerName FROM Customer with(nolock)  WHERE fchrAccountID='{0}' AND fchrCustomer='{1}' ", ToSqlText(fchrAccountID), ToSqlText(code));
			SqlCommand selectCd = new SqlCommand(strCmd, _connectionobject);
			object objT = selectCd.ExecuteScalar();
			selectCd.Dispose();

			if (objT == null) objT = "";

			return objT.ToString();
		}
		#endregion

		#region 零售与供应链的编码转换

		/// <summary>
		/// Packs a code into a braced GUID-format string that RMID2U8SCMCode can unpack. After
		/// upper-casing, digits and A–E are kept as they are and every other character becomes an F
		/// token. The first two characters hold 32 minus the encoded length, and the encoded text
		/// is left-padded with zeros to 30 characters. Example: "a1g" → "A1F01" (length 5) → "27" +
		/// 25 zeros + "A1F01" → {27000000-0000-0000-0000-0000000A1F01}. An encoded text longer than
		/// 30 characters makes GetFullString throw.
		/// </summary>
		public string U8SCMCode2RMID(string strCode)
		{
			StringBuilder sbld = new StringBuilder();
			char c;
			for (int i = 0; i < strCode.ToUpper().Length;i++)
			{
				c = strCode.ToUpper()[i];
				// The kept characters are exactly the hex digits other than F, which leaves F free
				// to mark the start of a converted token.
				if ((c > '/' && c < ':') || (c > '@' && c < 'F')) sbld.Append(c);
				else sbld.Append(ConvertBigChar(c));
			}
			strCode = sbld.ToString();

			int iValueLenth = strCode.Length;
			string strValue = string.Format("{0}{1}", GetFullString(32 - iValueLenth, 2), GetFullString(strCode, 30));
			// Cuts the 32 characters into the 8-4-4-4-12 groups of a GUID string.
			strCode = string.Format("{0}-{1}-{2}-{3}-{4}", strValue.Substring(0, 8), strValue.Substring(8, 4), strValue.Substring(12, 4), strValue.Substring(16, 4), strValue.Substring(20));

			return "{" + strCode + "}";
		}

		/// <summary>
		/// Reverses U8SCMCode2RMID. It strips braces and dashes, reads the two-digit prefix N and
		/// skips the first N characters, prefix included, which leaves the last 32 − N: the encoded
		/// text. Each F starts a three-character token, so "{27000000-0000-0000-0000-0000000A1F01}"
		/// gives "A1F01" and then "A1G".
		/// </summary>
		public string RMID2U8SCMCode(string strID)
		{
			// When the string starts with a brace, both the first and the last characters are
			// dropped.
			if (strID.StartsWith("{")) strID = strID.Substring(1, strID.Length - 2);
			strID = strID.ToUpper().Replace("-", "");
			int iValueLenth = Convert.ToInt32(strID.Substring(0, 2));
			strID = strID.Substring(iValueLenth);

			StringBuilder sbld = new StringBuilder();
			for (int i = 0; i < strID.Length; i++)
			{
				char c = strID[i];
				// Uses the same kept range as the encoder; any other character is taken as the F
				// of a token, so three characters are consumed, i += 2 plus the loop's i++.
				if ((c > '/' && c < ':') || (c > '@' && c < 'F')) sbld.Append(c);
				else { sbld.Append(ConvertRealChar(strID.Substring(i, 3))); i += 2; }
			}
			return sbld.ToString();
		}

		/// <summary>
		/// Encodes a character as F followed by its distance from 'F' in at least two digits: 'G' →
		/// F01, 'Z' → F20, 'F' itself → F00.
		/// </summary>
		private string ConvertBigChar(char c)
		{
			int iValue = c - 70;   //'F' = 70
			string strValue = iValue.ToString();
			if (strValue.Length == 1) strValue = string.Format("F0{0}",strValue);
			else strValue = string.Format("F{0}", strValue);

			return strValue;
		}

		/// <summary>
		/// Inverse of ConvertBigChar: reads the number after the F and adds 70 back, so "F20" →
		/// 'Z'.
		/// </summary>
		private char ConvertRealChar(string value)
		{
			int iValue = Convert.ToInt32(value.Substring(1));
			return Convert.ToChar(70 + iValue);   //'F' = 70
		}

		/// <summary>
		/// Left-pads with zeros up to length; new string throws ArgumentOutOfRangeException when
		/// value is already longer than length.
		/// </summary>
		private string GetFullString(string value, int length)
		{
			return string.Format(@"{0}{1}", new string('0', length - value.Length), value);
		}

		/// <summary>
		/// Pads a number, as for the two-digit length prefix: 27 → "27", 5 → "05".
		/// </summary>
		private string GetFullString(int value, int length)
		{
			return GetFullString(value.ToString(), length);
		}
		#endregion

		#region Private Methods
		/// <summary>
		/// 转义SQL字符串中的单引号
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		private static string ToSqlText(object value)
		{
			// Doubles single quotes so the value can sit inside a '...' literal in the formatted
			// SQL. Null stays null, which string.Format renders as empty.
			if (null == value) return null;
			return value.ToString().Replace("'", "''");
		}

		/// <summary>
		/// 得到编码
		/// </summary>
		/// <param name="sCommand"></param>
		/// <returns></returns>
		private string GetCode(string sCommand)
		{
			// Runs a single-value query on the shared connection; when there is no row, the result
			// is an empty string.
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.CommandText = sCommand;
			sqlCommand.Connection = _connectionobject;
			object objCode = sqlCommand.ExecuteScalar();
			if (null != objCode) return objCode.ToString();
			else return string.Empty;
		}

		/// <summary>
		/// 得到编码
		/// </summary>
		/// <param name="accountID"></param>
		/// <param name="name"></param>
		/// <param name="id"></param>
		/// <param name="otherSql"></param>
		/// <returns></returns>
		private string GetCode(string accountID, string name, string id, string otherSql)
		{
			// Code lookup with a write-back cache. InterconvertList is read by account, record
			// name and ID. On a miss, otherSql reads the code from the source table, and if one is
			// found the pair is inserted so the next call is answered from InterconvertList. When
			// neither source has it, "" is returned and nothing is stored, so the source table is
			// queried again on the next call.
			string sql = string.Format("SELECT fchrCodeValue FROM InterconvertList with(nolock) WHERE fchrAccountID='{0}' AND fchrRecordName='{1}' AND fchrIDValue='{2}'", ToSqlText(accountID), ToSqlText(name), ToSqlText(id));
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.CommandText = sql;
			sqlCommand.Connection = _connectionobject;
			object objCode = sqlCommand.ExecuteScalar();
			
			if (null == objCode)
			{
				objCode = GetCode(otherSql);
				
				if (objCode.ToString() != string.Empty)
				{
					sqlCommand.CommandText = string.Format("INSERT InterconvertList(fchrAccountID,fchrRecordName,fchrIDValue,fchrCodeValue) VALUES('{0}','{1}','{2}','{3}')", ToSqlText(accountID), ToSqlText(name), ToSqlText(id), ToSqlText(objCode));
					sqlCommand.ExecuteNonQuery();
				}
			}

			sqlCommand.Dispose();

			return objCode.ToString();
		}

		/// <summary>
		/// Same as the four-argument GetCode, but otherValue is part of the key in
		/// fchrOtherCondition, so one ID can map to different codes per condition.
		/// </summary>
		private string GetCode(string accountID, string name, string id, string otherValue, string otherSql)
		{
			string sql = string.Format("SELECT fchrCodeValue FROM InterconvertList with(nolock) WHERE fchrAccountID='{0}' AND fchrRecordName='{1}' AND fchrIDValue='{2}' AND fchrOtherCondition='{3}'", ToSqlText(accountID), ToSqlText(name), ToSqlText(id), ToSqlText(otherValue));
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.CommandText = sql;
			sqlCommand.Connection = _connectionobject;
			object objCode = sqlCommand.ExecuteScalar();

			if (null == objCode)
			{
				objCode = GetCode(otherSql);

				if (objCode.ToString() != string.Empty)
				{
					sqlCommand.CommandText = string.Format("INSERT InterconvertList(fchrAccountID,fchrRecordName,fchrIDValue,fchrCodeValue,fchrOtherCondition) VALUES('{0}','{1}','{2}','{3}','{4}')", ToSqlText(accountID), ToSqlText(name), ToSqlText(id), ToSqlText(objCode), ToSqlText(otherValue));
					sqlCommand.ExecuteNonQuery();
				}
			}
			sqlCommand.Dispose();

			return objCode.ToString();
		}


		/// <summary>
		/// 得到ID
		/// </summary>
		/// <param name="sCommand"></param>
		/// <returns></returns>
		private string GetID(string sCommand)
		{
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.CommandText = sCommand;
			sqlCommand.Connection = _connectionobject;
			object objCode = sqlCommand.ExecuteScalar();
			if (null != objCode) return objCode.ToString();
			else return null;
		}

		/// <summary>
		/// 得到ID
		/// </summary>
		/// <param name="accountID"></param>
		/// <param name="name"></param>
		/// <param name="code"></param>
		/// <returns></returns>
		private string GetID(string accountID, string name, string code, string otherSql)
		{
			// ID lookup with the same cache pattern. InterconvertList is read by account, record
			// name and code. On a miss, GetNewID takes the ID from otherSql or generates one, then
			// stores it. A null from GetNewID means its insert hit a duplicate key, so this method
			// calls itself to read the row that now exists. The result is wrapped in braces when
			// it lacks them.
			string sql = string.Format("SELECT fchrIDValue FROM InterconvertList with(nolock) WHERE fchrAccountID='{0}' AND fchrRecordName='{1}' AND fchrCodeValue='{2}'", ToSqlText(accountID), ToSqlText(name), ToSqlText(code));
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.CommandText = sql;
			sqlCommand.Connection = _connectionobject;
			object objID = sqlCommand.ExecuteScalar();
			sqlCommand.Dispose();

			if (objID == null) objID = GetNewID(accountID, name, code, otherSql);
			if (objID == null)  return GetID(accountID, name, code, otherSql);
			else
			{
				if (!objID.ToString().StartsWith("{")) objID = "{" + objID.ToString() + "}";
				return objID.ToString();
			}
		}

		/// <summary>
		/// Variant that is also keyed by otherValue in fchrOtherCondition; unlike the four-argument
		/// GetID, it returns the stored value without adding braces.
		/// </summary>
		private string GetID(string accountID, string name, string code, string otherValue, string otherSql)
		{
			string sql = "SELECT fchrIDValue FROM InterconvertList with(nolock) WHERE fchrAccountID='{0}' AND fchrRecordName='{1}' AND fchrCodeValue='{2}' AND fchrOtherCondition='{3}'";
			sql = string.Format(sql, ToSqlText(accountID), ToSqlText(name), ToSqlText(code), ToSqlText(otherValue));
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.CommandText = sql;
			sqlCommand.Connection = _connectionobject;
			object objID = sqlCommand.ExecuteScalar();
			sqlCommand.Dispose();

			if (objID == null) objID = GetNewID(accountID, name, code, otherValue, otherSql);
			if (objID == null) return GetID(accountID, name, code, otherValue, otherSql);
			else return objID.ToString();
		}

		/// <summary>
		/// 获取一个新的Guid
		/// </summary>
		/// <returns></returns>
		public string GetNewGuid()
		{
			// A plain Guid in the default lowercase dashed form, without braces.
			return Guid.NewGuid().ToString();
		}

		/// <summary>
		/// 获取一个新的ID
		/// </summary>
		/// <returns></returns>
		public string GetNewID()
		{
			// Replaces the first hex digit of a new GUID with F and adds braces, e.g. 3f2504e0-…
			// becomes {Ff2504e0-…}; the result still parses as a GUID.
			string strID = "{F" + Guid.NewGuid().ToString("D").Substring(1) + "}";

			return strID;
		}

		/// <summary>
		/// 获取一个新的ID,并保存到对照表中
		/// </summary>
		/// <param name="accountID"></param>
		/// <param name="name"></param>
		/// <param name="code"></param>
		/// <param name="strSql"></param>
		/// <returns></returns>
		private string GetNewID(string accountID, string name, string code, string strSql)
		{
			// Uses the source query strSql when one is given. It falls back to a generated ID from
			// GetNewID() when strSql is null or empty or returns no row. The pair is then inserted
			// into InterconvertList. SQL Server error 2627 (duplicate key) returns null so that
			// GetID re-reads the existing row. Any other SqlException is rethrown as a plain
			// Exception carrying the inner or own message.
			try
			{
				SqlCommand sqlCommand = new SqlCommand();
				sqlCommand.Connection = _connectionobject;
				sqlCommand.CommandText = strSql;
				object objID = null;
				if (!string.IsNullOrEmpty(strSql))
				{
					objID = sqlCommand.ExecuteScalar();
				}

				if (objID == null)
					objID = GetNewID();

				sqlCommand.CommandText = string.Format("INSERT InterconvertList(fchrAccountID,fchrRecordName,fchrIDValue,fchrCodeValue) VALUES('{0}','{1}','{2}','{3}')", ToSqlText(accountID), ToSqlText(name), ToSqlText(objID), ToSqlText(code));
				sqlCommand.ExecuteNonQuery();
				sqlCommand.Dispose();

				return objID.ToString();
			}
			catch (SqlException ex)
			{
				if (ex.Number == 2627) return null;
				else throw new Exception(ex.InnerException != null ? ex.InnerException.Message : ex.Message);
			}
		}

		/// <summary>
		/// Like the four-argument GetNewID, but it also stores fchrOtherCondition and runs strSql
		/// without checking it first. Any SqlException, including a duplicate key, propagates to
		/// the caller.
		/// </summary>
		private string GetNewID(string accountID, string name, string code, string otherValue, string strSql)
		{
			SqlCommand sqlCommand = new SqlCommand();
			sqlCommand.Connection = _connectionobject;
			sqlCommand.CommandText = strSql;
			object objID = sqlCommand.ExecuteScalar();

			if (objID == null) objID = GetNewID();

			sqlCommand.CommandText = string.Format("INSERT InterconvertList(fchrAccountID,fchrRecordName,fchrIDValue,fchrCodeValue,fchrOtherCondition) VALUES('{0}','{1}','{2}','{3}','{4}')", ToSqlText(accountID), ToSqlText(name), ToSqlText(objID), ToSqlText(code), ToSqlText(otherValue));
			sqlCommand.ExecuteNonQuery();
			sqlCommand.Dispose();

			return objID.ToString();
		}


		/// <summary>
		/// 检查 GUID
		/// </summary>
		/// <param name="sID"></param>
		/// <param name="sName"></param>
		private void CheckGUID(string sID, string sName)
		{
			// Throws the resource message, formatted with sName, when sID is null, empty or not
			// accepted by the Guid constructor.
			if (null == sID || sID.Length <= 0) throw new Exception(string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0018, sName));
			Guid id = System.Guid.Empty;
			try
			{
				id = new Guid(sID);
			}
			catch
			{
				throw new Exception(string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0018, sName));
			}
		}

		/// <summary>
		/// 验证空字符串
		/// </summary>
		/// <param name="sString"></param>
		/// <param name="sName"></param>
		private void CheckNullString(string sString, string sName)
		{
			// Throws the same resource message for null or empty text; whitespace-only text
			// passes.
			if (string.IsNullOrEmpty(sString)) throw new Exception(string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0018, sName));
		}

		private bool CheckCodeFormate(string strCode)
		{
			return false;
		}

		private bool CheckIDFormate(string strID)
		{
			return true;
		}

		#endregion

		#region Public Methods
		/// <summary>
		/// Both arguments must pass CheckGUID. GetCode then answers from InterconvertList under
		/// "Warehouse" or falls back to C_SQL_GetWhCode. GetWarehouseID uses the same record name,
		/// so a mapping stored in either direction answers both.
		/// </summary>
		public string GetWhCode(string fchrAccountID, string WarehouseID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(WarehouseID, "仓库ID");
			if (CheckIDFormate(WarehouseID)) return GetCode(fchrAccountID, "Warehouse", WarehouseID, string.Format(C_SQL_GetWhCode, fchrAccountID, WarehouseID));
			else return RMID2U8SCMCode(WarehouseID);
		}

		/// <summary>
		/// An empty or whitespace-only EmployeeID is returned unchanged before any check. Otherwise
		/// the store's fbitEmployeeTransferred flag decides the result. When the flag is set, the
		/// code comes from Employee with source 2, keyed by "2" in InterconvertList; when it is not
		/// set, "" is returned.
		/// </summary>
		public string GetEmployeeCode(string fchrAccountID, string StoreDefineID, string EmployeeID)
		{
			if (EmployeeID.Trim().Length == 0) return EmployeeID;

			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(StoreDefineID, "门店ID");
			if (CheckIDFormate(EmployeeID))
			{
				string strCmd = string.Format("SELECT fbitEmployeeTransferred FROM StoreDefine with(nolock) WHERE fchrStoreDefineID='{0}'", StoreDefineID);
				SqlCommand selectCd = new SqlCommand(strCmd, _connectionobject);
				object objT = selectCd.ExecuteScalar();
				selectCd.Dispose();
				// The flag may come back as "1" or as a bool, whose ToString gives "True", hence
				// both tests.
				if (objT.ToString() == "1" || objT.ToString().ToLower() == "true") return GetCode(fchrAccountID, "Employee", EmployeeID, "2", string.Format(C_SQL_GetEmployeeCode, fchrAccountID, ToSqlText(EmployeeID), 2));
				else return string.Empty;
			}
			else
				return RMID2U8SCMCode(EmployeeID);
		}

		public string GetInventoryTypeCode(string fchrAccountID, string InventoryTypeID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(InventoryTypeID, "存货类型ID");
			if (CheckIDFormate(InventoryTypeID)) return GetCode(fchrAccountID, "InventoryType", InventoryTypeID, string.Format(C_SQL_GetInventoryTypeCode, fchrAccountID, InventoryTypeID));
			else return RMID2U8SCMCode(InventoryTypeID);
		}

		/// <summary>
		/// "Reason" is shared with GetReasonID, so a stored pair serves both directions.
		/// </summary>
		public string GetBackCode(string fchrAccountID, string BackID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(BackID, "退货原因ID");
			if (CheckIDFormate(BackID)) return GetCode(fchrAccountID, "Reason", BackID, string.Format(C_SQL_GetReasonCode, fchrAccountID, BackID));
			else return RMID2U8SCMCode(BackID);
		}

		public string GetUnitCode(string fchrAccountID, string UnitID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(UnitID, "计量单位ID");
			if (CheckIDFormate(UnitID)) return GetCode(fchrAccountID, "Unit", UnitID, string.Format(C_SQL_GetUnitCode, fchrAccountID, UnitID));
			else return RMID2U8SCMCode(UnitID);
		}

		public string GetInventoryCode(string fchrAccountID, string InventoryID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(InventoryID, "存货ID");
			if (CheckIDFormate(InventoryID)) return GetCode(fchrAccountID, "Inventory", InventoryID, string.Format(C_SQL_GetInventoryCode, fchrAccountID, InventoryID));
			else return RMID2U8SCMCode(InventoryID);
		}

		public string GetReceiveSendTypeCode(string fchrAccountID, string fchrRSTypeID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(fchrRSTypeID, "收发类别ID");
			if (CheckIDFormate(fchrRSTypeID)) return GetCode(fchrAccountID, "ReceiveSendType", fchrRSTypeID, string.Format(C_SQL_GetReceiveSendTypeCode, fchrAccountID, fchrRSTypeID));
			else return RMID2U8SCMCode(fchrRSTypeID);
		}

		/// <summary>
		/// The value code is keyed together with DefID, so the same value code under different
		/// user-defined items maps to separate IDs, returned without added braces.
		/// </summary>
		public string GetUserDefValID(string fchrAccountID, string ValCode, string DefID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(ValCode, "自由项或自定义项值的编码");
			CheckGUID(DefID, "自由项或自定义ID");
			return GetID(fchrAccountID, "UserDefVal", ValCode, DefID, string.Format(C_SQL_GetUserDefValID, fchrAccountID, ToSqlText(ValCode), DefID));
		}

		/// <summary>
		/// source is both the fchrOtherCondition key and the fintSource filter; GetEmployeeCode
		/// reads the same record name with source "2".
		/// </summary>
		public string GetEmployeeID(string fchrAccountID, string EmpCode, string source)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(EmpCode, "营业员的编码");
			return GetID(fchrAccountID, "Employee", EmpCode, source, string.Format(C_SQL_GetEmployeeID, fchrAccountID, ToSqlText(EmpCode), ToSqlText(source)));
		}

		/// <summary>
		/// fintModel is stored as the extra condition, so each model keeps its own ID for the same
		/// sale-type code.
		/// </summary>
		public string GetSaleTypeID(string fchrAccountID, string SaleTypeCode, int fintModel)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(SaleTypeCode, "销售类型编码");
			if (CheckCodeFormate(SaleTypeCode)) return U8SCMCode2RMID(SaleTypeCode);
			else return GetID(fchrAccountID, "SaleType", SaleTypeCode, fintModel.ToString(), string.Format(C_SQL_GetSaleTypeID, fchrAccountID, ToSqlText(SaleTypeCode), fintModel));
		}

		/// <summary>
		/// Validates the account GUID and a non-empty code, then GetID returns the mapped ID or the
		/// source-table ID. If the source table has none, it creates one with GetNewID(); the
		/// result is in braces.
		/// </summary>
		public string GetUserDefID(string fchrAccountID, string UserDefCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(UserDefCode, "自由项或自定义项编码");
			if (CheckCodeFormate(UserDefCode)) return U8SCMCode2RMID(UserDefCode);
			else return GetID(fchrAccountID, "UserDef", UserDefCode, string.Format(C_SQL_GetUserDefID, fchrAccountID, ToSqlText(UserDefCode)));
		}

		public string GetReasonID(string fchrAccountID, string ReasonCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(ReasonCode, "退货原因编码");
			if (CheckCodeFormate(ReasonCode)) return U8SCMCode2RMID(ReasonCode);
			else return GetID(fchrAccountID, "Reason", ReasonCode, string.Format(C_SQL_GetReasonID, fchrAccountID, ToSqlText(ReasonCode)));
		}

		public string GetWarehouseID(string fchrAccountID, string fchrWhCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(fchrWhCode, "仓库编码");
			if (CheckCodeFormate(fchrWhCode)) return U8SCMCode2RMID(fchrWhCode);
			else return GetID(fchrAccountID, "Warehouse", fchrWhCode, string.Format(C_SQL_GetWarehouseID, fchrAccountID, ToSqlText(fchrWhCode)));
		}

		public string GetSettlementID(string fchrAccountID, string SettlementCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(SettlementCode, "结算方式编码");
			if (CheckCodeFormate(SettlementCode)) return U8SCMCode2RMID(SettlementCode);
			else return GetID(fchrAccountID, "Settlement", SettlementCode, string.Format(C_SQL_GetSettlementID, fchrAccountID, ToSqlText(SettlementCode)));
		}

		public string GetDepartmentID(string fchrAccountID, string DepartCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(DepartCode, "部门编码");
			if (CheckCodeFormate(DepartCode)) return U8SCMCode2RMID(DepartCode);
			else return GetID(fchrAccountID, "Depart", DepartCode, string.Format(C_SQL_GetDepartmentID, fchrAccountID, ToSqlText(DepartCode)));
		}

		public string GetExpresscoID(string fchrAccountID, string ExpresscoCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(ExpresscoCode, "物流公司编码");
			if (CheckCodeFormate(ExpresscoCode)) return U8SCMCode2RMID(ExpresscoCode);
			else return GetID(fchrAccountID, "Expressco", ExpresscoCode, string.Format(C_SQL_GetExpresscoID, fchrAccountID, ToSqlText(ExpresscoCode)));
		}


		/// <summary>
		/// Stores under "EinvoiceOrg" and matches the code against fchrU8Code in EinvoiceOrg.
		/// </summary>
		public string GetEinvoiceOrgID(string fchrAccountID, string ExpresscoCode)
        {
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(ExpresscoCode, "开票组织编码");
			if (CheckCodeFormate(ExpresscoCode)) return U8SCMCode2RMID(ExpresscoCode);
			else return GetID(fchrAccountID, "EinvoiceOrg", ExpresscoCode, string.Format(C_SQL_GetEinvoiceOrgID, fchrAccountID, ToSqlText(ExpresscoCode)));
		}
		public string GetCustomerID(string fchrAccountID, string fchrCustomer)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(fchrCustomer, "客户编码");
			if (CheckCodeFormate(fchrCustomer)) return U8SCMCode2RMID(fchrCustomer);
			else return GetID(fchrAccountID, "Customer", fchrCustomer, string.Format(C_SQL_GetCustomerID, fchrAccountID, ToSqlText(fchrCustomer)));
		}

		public string GetInventoryTypeID(string fchrAccountID, string TypeCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(TypeCode, "存货类型编码");
			if (CheckCodeFormate(TypeCode)) return U8SCMCode2RMID(TypeCode);
			else return GetID(fchrAccountID, "InventoryType", TypeCode, string.Format(C_SQL_GetInventoryTypeID, fchrAccountID, ToSqlText(TypeCode)));
		}

		public string GetUnitID(string fchrAccountID, string UnitCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(UnitCode, "计量单位编码");
			if (CheckCodeFormate(UnitCode)) return U8SCMCode2RMID(UnitCode);
			else return GetID(fchrAccountID, "Unit", UnitCode, string.Format(C_SQL_GetUnitID, fchrAccountID, ToSqlText(UnitCode)));
		}

		public string GetAreaID(string fchrAccountID, string AreaCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(AreaCode, "地区编码");
			if (CheckCodeFormate(AreaCode)) return U8SCMCode2RMID(AreaCode);
			else return GetID(fchrAccountID, "Area", AreaCode, string.Format(C_SQL_GetAreaID, fchrAccountID, ToSqlText(AreaCode)));
		}

		public string GetBOMID(string fchrAccountID, string BomCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(BomCode, "BOM编码");
			if (CheckCodeFormate(BomCode)) return U8SCMCode2RMID(BomCode);
			else return GetID(fchrAccountID, "Bom", BomCode, string.Format(C_SQL_GetBomID, fchrAccountID, ToSqlText(BomCode)));
		}

		/// <summary>
		/// Each unmapped detail code gets a fresh newid() from the server, and the stored mapping
		/// keeps it stable afterwards.
		/// </summary>
		public string GetBOMDetailID(string fchrAccountID, string BomDetailCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(BomDetailCode, "BOM子表编码");
			if (CheckCodeFormate(BomDetailCode)) return U8SCMCode2RMID(BomDetailCode);
			else return GetID(fchrAccountID, "BomDetail", BomDetailCode, C_SQL_GetBomDetailID);
		}

		/// <summary>
		/// Keyed by address code only; the three-argument overload keys the same record name by
		/// customer as well.
		/// </summary>
		public string GetAddressID(string fchrAccountID, string addressCode)
        {
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(addressCode, "客户收货地址编码");
			if (CheckCodeFormate(addressCode)) return U8SCMCode2RMID(addressCode);
			else return GetID(fchrAccountID, "Address", addressCode, string.Format(C_SQL_GetAddressID, fchrAccountID, ToSqlText(addressCode)));
		}

		public string GetPositionID(string fchrAccountID, string positionCode)
        {
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(positionCode, "仓库货位编码");
			return GetID(fchrAccountID, "Position", positionCode, string.Format(C_SQL_GetPositionID, fchrAccountID, ToSqlText(positionCode)));
        }

		/// <summary>
		/// No source query is passed, so the first call for an autoID generates a new ID through
		/// GetNewID(), and later calls return that stored ID.
		/// </summary>
		public string GetECOrderRetailID(string fchrAccountID, string autoID)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(autoID, "电商订单ID");
			return GetID(fchrAccountID, "ECOrderRetailID", autoID, null);
		}

		/// <summary>
		/// positionID is stored as the code and inventoryID as the extra condition, giving one ID
		/// per position and item pair.
		/// </summary>
		public string GetInvPositionID(string fchrAccountID, string positionID, string inventoryID)
        {
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(positionID, "货位ID");
			CheckNullString(inventoryID, "存货ID");
			return GetID(fchrAccountID, "InvPosition", positionID, inventoryID, string.Format(C_SQL_GetInvPositionID, fchrAccountID, ToSqlText(positionID), ToSqlText(inventoryID)));
        }

		/// <summary>
		/// customerID must be a GUID and becomes the extra condition, so equal address codes of
		/// different customers get different IDs.
		/// </summary>
		public string GetAddressID(string fchrAccountID, string customerID, string addressCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckGUID(customerID, "客户ID");
			CheckNullString(addressCode, "客户收货地址编码");
			return GetID(fchrAccountID, "Address", addressCode, customerID, string.Format(C_SQL_GetAddressID2, fchrAccountID, customerID, ToSqlText(addressCode)));
		}

		public string GetInventoryID(string fchrAccountID, string InventoryCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(InventoryCode, "存货编码");
			if (CheckCodeFormate(InventoryCode)) return U8SCMCode2RMID(InventoryCode);
			else return GetID(fchrAccountID, "Inventory", InventoryCode, string.Format(C_SQL_GetInventoryID, fchrAccountID, ToSqlText(InventoryCode)));
		}

		public string GetReceiveSendTypeID(string fchrAccountID, string receiveSendTypeCode)
		{
			CheckGUID(fchrAccountID, "账套ID");
			CheckNullString(receiveSendTypeCode, "收发类别编码");
			return GetID(fchrAccountID, "ReceiveSendType", receiveSendTypeCode, string.Format(C_SQL_GetReceiveSendTypeID, fchrAccountID, ToSqlText(receiveSendTypeCode))); 
		}
		#endregion

		#region 初始化
		/// <summary>
		/// 初始化
		/// </summary>
		public void Init(string strConn)
		{
			// Must run before any lookup, because every query uses _connectionobject, which stays
			// open until Release. A failure to open is wrapped in an Exception with the original
			// as its inner exception.
			try
			{
				this._connectionstring = strConn;
				this._connectionobject = new SqlConnection(this._connectionstring);
				this._connectionobject.Open();
			}
			catch (Exception exp)
			{
				throw new Exception("初始化XslExtForSCM对象错误", exp);
			}
		}
		#endregion

		#region 释放资源
		/// <summary>
		/// 释放资源
		/// </summary>
		public void Release()
		{
			// Closes the connection unless it is already closed; the object is kept, and a later
			// Init replaces it with a new connection.
			if (null != _connectionobject)
			{
				if (_connectionobject.State != System.Data.ConnectionState.Closed)
					_connectionobject.Close();
			}
		}
		#endregion

	}
}
