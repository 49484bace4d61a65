/*
 * Resolves a scanned gift-token barcode to item IDs using rules stored in SQL Server tables.
 * DoParse is the entry point: it gets a connection through MyConn, calls ParseBarCodeForGiftToken,
 * then closes the connection. ParseBarCodeForGiftToken loads the active usage rules for the
 * accounts listed in StoreDefine and tries each one with ParseGiftTokenBarCode until one returns
 * rows. Each rule supplies a 1-based start and a length that cut a substring out of the input, and
 * that substring is then matched against an item column chosen by the rule.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using UFRetail = UFIDA.Retail;
using UFUtility = UFIDA.Retail.Utility;
using UFIDA.Retail;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.Barcode
{
	public class GiftTokenParser : IRefParser
	{
		public GiftTokenParser()
		{
		}		
		
		private string m_strConnectString = String.Empty;
		private string m_TemplateID = String.Empty;
		private string m_ParentCondition = String.Empty;
		private SqlConnection myConn = null;
		public string ConnectString
		{
			get
			{
				return this.m_strConnectString;
			}
			set
			{
				this.m_strConnectString = value;
			}
		}
		public string TemplateID
		{
			get
			{
				return this.m_TemplateID;
			}
			set
			{
				this.m_TemplateID = value;
			}
		}
		public string ParentCondition
		{
			get
			{
				return this.m_ParentCondition;
			}
			set
			{
				this.m_ParentCondition = value;
			}
		}
		/// <summary>
		/// The getter creates the connection on first read, and only if ConnectString is non-empty.
		/// It opens the connection whenever it is not open, so any read can open a connection. It
		/// returns null when no connection string is set and none was assigned.
		/// </summary>
		public SqlConnection MyConn
		{
			get
			{
				if (myConn == null && this.ConnectString != String.Empty)
				{
					myConn = new SqlConnection(ConnectString);
				}
				if (myConn != null && myConn.State != ConnectionState.Open) 
				{
					UFUtility.SqlAccess.Open(myConn);
				}
				return myConn;
			}
			set 
			{
				myConn = value;
			}
		}
		
		#region IRefParser Members

		public bool DoParse(string sInput, out DataSet oData, out string sError)
		{
			bool bR = false;
			oData = null;
			sError = null;
			// Null or empty input returns false with both outputs null, and the database is never
			// touched.
			if (sInput==null || sInput.Length<=0)
				return bR;
			bR = ParseBarCodeForGiftToken(MyConn,sInput,out oData, out sError);
			// Each read of MyConn reopens a closed connection through the getter, so this check
			// reaches the getter before closing.
			if (MyConn != null && MyConn.State != ConnectionState.Closed) 
			{
				MyConn.Close ();
			}
			return bR;
		}
		#endregion

		public bool ParseBarCodeForGiftToken(SqlConnection oConn,string strInXML,out DataSet oOutData, out string strErr)
		{
			// The fallback is a new connection built from SysPara.ConnectionString. This method
			// neither opens nor closes it.
			if(oConn==null)
				oConn = new SqlConnection(SysPara.ConnectionString);
			oOutData = null;
			strErr = null;
            // Only rules with fbitNoUsed '0' are loaded, sorted by fintType descending. With types
            // 0 and 1 present, the type-1 rules (fchrGtCode lookup) are tried before the type-0
            // rules.
            string strSQL = String.Format("select fintType,fchrGtUsRuleID from [ItemGiftTokenUsingRule] where fbitNoUsed='0' AND fchrAccountID IN (SELECT sd.fchrAccountID FROM StoreDefine sd)  Order by fintType DESC");
			try
			{
				DataSet dtSet = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSQL);
				if(dtSet==null || dtSet.Tables.Count<=0 || dtSet.Tables[0].Rows.Count<=0)
				{
					strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
					return false;
				}
				DataTable dt = dtSet.Tables[0];
				int i;
				// The first rule that returns true wins. A failed rule's outputs are overwritten
				// by the next rule, so when every rule fails, the last rule's error is returned.
				for(i = 0;i < dt.Rows.Count; i++)
				{
					string strID = dt.Rows[i]["fchrGtUsRuleID"].ToString();
					int intType = Convert.ToInt32(dt.Rows[i]["fintType"]);
					bool bRet = ParseGiftTokenBarCode(intType,strID,oConn,strInXML,out oOutData,out strErr);
					if(bRet)
						return true;

				}
			}
			catch(Exception ex)
			{
				strErr = ex.Message;
			}
			return false;
		
		}
		/// <summary>
		/// When intType is 0, fintItem picks which item column the substring is matched against.
		/// Any other type matches fchrGtCode.
		/// </summary>
		public bool ParseGiftTokenBarCode(int intType,string strID,SqlConnection oConn,string strInXML,out DataSet oOutData,out string strErr)
		{
			string strSql="";
			string strCode = strInXML.Trim();
			DataSet dt = new DataSet();
			strErr = "";
			oOutData = null;
			if(intType==0)
			{
				strSql = "select fintStart,fintLength,fintItem from ItemGiftTokenUsingRule where fchrGtUsRuleID = @GtUsRuleID";
				try
				{
					dt = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSql,new SqlParameter[] { new SqlParameter("@GtUsRuleID", strID) });
					if(dt == null || dt.Tables.Count<=0 || dt.Tables[0].Rows.Count <= 0)
					{
						strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
						return false;
					}
				}
				catch(Exception ex)
				{
					strErr = ex.Message;
					UFUtility.Logger.WriteLine(ex.ToString());
					return false;
				}	
				// Convert.ToInt16 is outside any try here, so a value beyond the Int16 range
				// throws to the caller's catch and stops the remaining rules.
				int start = Convert.ToInt16(dt.Tables[0].Rows[0]["fintStart"]);
				int len = Convert.ToInt16(dt.Tables[0].Rows[0]["fintLength"]);
				int Item = Convert.ToInt16(dt.Tables[0].Rows[0]["fintItem"]);
				try
				{
					// Example: start 3 and len 4 on "AB1234XY" give "1234". A start below 1, or
					// start-1+len past the input's end, throws and is caught below as
					// RES_STR_INFO_0003.
					string sSubCode = strCode.Substring(start-1,len);
					SqlParameter[] oParams = new SqlParameter[1];
					// 1 matches the item code, 2 the add code and 3 the barcode. Each also
					// requires fbitIsGiftToken=1 and fintBackRule=1. Any other value returns false
					// with strErr empty.
					switch(Item)
					{
						case 1:
							oParams.SetValue(new SqlParameter("@ItemCode",sSubCode),0);
							strSql = "SELECT fchrItemID FROM item where fchrItemCode=@ItemCode AND fbitIsGiftToken=1 AND fintBackRule=1 ";
							dt = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSql,oParams);
							if(dt == null || dt.Tables.Count<=0 || dt.Tables[0].Rows.Count <= 0)
							{
								strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
								return false;
							}
							oOutData = dt;
							break;
						case 2:
							oParams.SetValue(new SqlParameter("@AddCode",sSubCode),0);
							strSql = "SELECT fchrItemID FROM item where fchrAddCode=@AddCode AND fbitIsGiftToken=1 AND fintBackRule=1 ";
							dt = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSql,oParams);
							if(dt == null || dt.Tables.Count<=0 || dt.Tables[0].Rows.Count <= 0)
							{
								strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
								return false;
							}
							oOutData = dt;
							break;
						case 3:
							oParams.SetValue(new SqlParameter("@BarCode",sSubCode),0);
							strSql = "SELECT fchrItemID FROM item where fchrBarCode=@BarCode AND fbitIsGiftToken=1 AND fintBackRule=1 ";
							dt = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSql,oParams);
							if(dt == null || dt.Tables.Count<=0 || dt.Tables[0].Rows.Count <= 0)
							{
								strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
								return false;
							}
							oOutData = dt;
							break;
						default:
							return false;
					}
				}
				catch(Exception ex)
				{
					strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0003;
					UFUtility.Logger.WriteLine(ex.ToString());
					return false;
				}
			}
			else
			{
				strSql = "select fintStart,fintLength,fintItem from ItemGiftTokenUsingRule where fchrGtUsRuleID = @GtUsRuleID";
				try
				{
					dt = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSql,new SqlParameter[] { new SqlParameter("@GtUsRuleID", strID) });
					if(dt == null || dt.Tables.Count<=0 || dt.Tables[0].Rows.Count <= 0)
					{
						strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
						return false;
					}
				}
				catch(Exception ex)
				{
					strErr = ex.Message;
					UFUtility.Logger.WriteLine(ex.ToString());
					return false;
				}	
				int start = Convert.ToInt16(dt.Tables[0].Rows[0]["fintStart"]);
				int len = Convert.ToInt16(dt.Tables[0].Rows[0]["fintLength"]);
				dt = null;
				// Unlike the type-0 path, this Substring is outside a try. An out-of-range cut
				// throws to ParseBarCodeForGiftToken, which records the message and tries no
				// further rules.
				string sGtCode = strCode.Substring(start - 1, len);
				// This lookup has no gift-token or back-rule filter, unlike the type-0 queries.
				strSql = "SELECT fchrItemID FROM item WHERE fchrGtCode=@GtCode";
				try
				{
					dt = UFUtility.SqlAccess.ExecuteDataset(oConn,CommandType.Text,strSql,new SqlParameter[] { new SqlParameter("@GtCode", sGtCode) });
					if(dt == null || dt.Tables.Count<=0 || dt.Tables[0].Rows.Count <= 0)
					{
						strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0002;
						return false;
					}
					oOutData = dt;
				}
				catch(Exception ex)
				{
					strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0003;
					UFUtility.Logger.WriteLine(ex.ToString());
					return false;
				}
			}
			// This line is reached only after a lookup returned rows, so oOutData holds a table of
			// fchrItemID values.
			return true;

		}
	}
}
