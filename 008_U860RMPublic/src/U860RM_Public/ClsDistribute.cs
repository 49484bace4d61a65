/*
 * Records which stores or other targets each receipt is distributed to, queues rows for store
 * download, and marks receipts as assigned, all as a COM+ serviced component that requires a
 * transaction. Callers mostly pass in an open ADO Connection. Each method builds T-SQL text,
 * quoting values through SqlText and identifiers through SqlName, then runs it directly or calls a
 * stored procedure. Failures do not throw to the caller; methods return false, null or "" and put
 * a Chinese message into a ref error string. Most methods also vote on the surrounding COM+
 * transaction through SetComplete or SetAbort.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using ADODB;
using Microsoft.VisualBasic;
using System.Data;
using Microsoft.VisualBasic.CompilerServices;
namespace U860RM_Public.U860RM_Public
{

	[ClassInterface(ClassInterfaceType.None), Guid("CE69E965-FEA8-4614-A345-A711E48E9217"), 
	ComClass("CE69E965-FEA8-4614-A345-A711E48E9217", "5E0E055B-B43A-40D7-A090-ABC9CC6C67E4", "CE69E965-FEA8-4614-A345-A711E48E9217")]
	[ProgId("U860RM_Public.ClsDistribute")]
	[Transaction(TransactionOption.Required)]
	public partial class ClsDistribute : ServicedComponent, ClsDistribute._ClsDistribute
	{
		/// <summary>
		/// These COM identifiers repeat the GUID strings in the Guid and ComClass attributes above,
		/// so a change to one must be made in both places. ClassId and EventsId hold the same
		/// value.
		/// </summary>
		public const string ClassId = "CE69E965-FEA8-4614-A345-A711E48E9217";
		public const string InterfaceId = "5E0E055B-B43A-40D7-A090-ABC9CC6C67E4";
		public const string EventsId = "CE69E965-FEA8-4614-A345-A711E48E9217";
		private const string ErrUnknown = "未知错误";
		/// <summary>
		/// Passed as the error source to UDRP_Helpers.RaiseError whenever a method reports an
		/// unexpected failure.
		/// </summary>
		private const string myUnhandledError = "U860RM_Public.ClsDistribute";

		public ClsDistribute()
		{
			
		}

		/// <summary>
		/// Doubles every single quote so the value can sit inside a '...' SQL literal; for example
		/// O'Neil becomes O''Neil. Null comes back as null, and concatenating null in C# adds
		/// nothing, so the literal ends up empty.
		/// </summary>
		private static string SqlText(string value)
		{
			return value == null ? null : value.Replace("'", "''");
		}

		/// <summary>
		/// Checks a table or column name before it is pasted unquoted into SQL, and returns the
		/// trimmed name. Accepted forms are dot-separated parts, each either a word (letters,
		/// digits, underscore) or a bracketed name. For example "dbo.RetailPrice" and "dbo.[Price
		/// List]" pass, while "a b", "x;y" and "" throw ArgumentException. A null name is treated
		/// as "" and is rejected.
		/// </summary>
		private static string SqlName(string name)
		{
			string tmpName = name == null ? "" : name.Trim();
			// The \z anchor matches only at the true end of the string, so a trailing newline
			// cannot slip past the way it can with $.
			if (!Regex.IsMatch(tmpName, @"^(\[[^\]]+\]|\w+)(\.(\[[^\]]+\]|\w+))*\z"))
			{
				throw new ArgumentException("Invalid object name: " + name);
			}
			return tmpName;
		}

		/// <summary>
		/// Gathers the trimmed ID attribute of every descendant element named Row, in document
		/// order, into arrDetail as a zero-based object array. For example, &lt;X&gt;&lt;Row ID=" a
		/// "/&gt;&lt;Row ID="b"/&gt;&lt;/X&gt; yields {"a","b"}. The return value is always null;
		/// the real output is arrDetail.
		/// </summary>
		private object getXMLCard(ref MSXML2.IXMLDOMElement Row, ref string strErr, ref object arrDetail)
		{
			try
			{
				// The array starts with one null slot, so input without any Row element leaves
				// arrDetail as a single null entry instead of an empty array.
				arrDetail = new object[1];
				int I = 0;
				{
					// getElementsByTagName searches all descendants, not only direct children, and
					// the loop bound is read once before the loop starts.
					var forEndVar = Row.getElementsByTagName("Row").length - 1;
					for (I = 0; I <= forEndVar; I++)
					{
						MSXML2.IXMLDOMElement tmpXMLRow = (MSXML2.IXMLDOMElement) Row.getElementsByTagName("Row").get_item(I);
						string tmpdetailid = "";
						// MSXML reports a missing attribute as a null variant, which arrives here
						// as DBNull. That case becomes "".
						if (Information.IsDBNull(tmpXMLRow.getAttribute("ID")))
						{
							tmpdetailid = "";
						}
						else
						{
							tmpdetailid = Strings.Trim(Conversions.ToString(tmpXMLRow.getAttribute("ID")));
						}
						arrDetail = Utils.CopyArray(((Array) arrDetail), new object[I + 1]);
						NewLateBinding.LateIndexSet(arrDetail, new object[]{I, tmpdetailid}, null);
					}
				}


				return null;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				// An earlier message in strErr is kept. Only when strErr is empty does the method
				// set a generic message and call RaiseError.
				if (Operators.CompareString(strErr, "", false) == 0)
				{
					strErr = "发生未知错误！";
					string errSource = myUnhandledError;
					string errProc = "getXMLCard Sub";
					UDRP_Helpers.RaiseError(ref errSource, ref errProc);
				}
				ProjectData.ClearProjectError();
				return null;
			}
		}

		private object getXMLCard(ref MSXML2.IXMLDOMElement Row, ref string strErr, ref object arrDetail, ref object arrDetailCounntID)
		{
			try
			{
				arrDetail = new object[1];
				int I = 0;
				{
					var forEndVar = Row.getElementsByTagName("Row").length - 1;
					for (I = 0; I <= forEndVar; I++)
					{
						MSXML2.IXMLDOMElement tmpXMLRow = (MSXML2.IXMLDOMElement) Row.getElementsByTagName("Row").get_item(I);
						string tmpdetailid = "";
						if (Information.IsDBNull(tmpXMLRow.getAttribute("ID")))
						{
							tmpdetailid = "";
						}
						else
						{
							tmpdetailid = Strings.Trim(Conversions.ToString(tmpXMLRow.getAttribute("ID")));
						}
						arrDetail = Utils.CopyArray(((Array) arrDetail), new object[I + 1]);
						NewLateBinding.LateIndexSet(arrDetail, new object[]{I, tmpdetailid}, null);
						// tmpdetailid is reused here and now holds the account ID, not the Row ID.
						if (Information.IsDBNull(tmpXMLRow.getAttribute("fchrAccountID")))
						{
							tmpdetailid = "";
						}
						else
						{
							tmpdetailid = Strings.Trim(Conversions.ToString(tmpXMLRow.getAttribute("fchrAccountID")));
						}
						// The account array is grown to the same length as arrDetail on every
						// pass, so both arrays keep the same upper bound.
						arrDetailCounntID = Utils.CopyArray(((Array) arrDetailCounntID), new object[I + 1]);
						NewLateBinding.LateIndexSet(arrDetailCounntID, new object[]{I, tmpdetailid}, null);
					}
				}


				return null;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				if (Operators.CompareString(strErr, "", false) == 0)
				{
					strErr = "发生未知错误！";
					string errSource = myUnhandledError;
					string errProc = "getXMLCard Sub";
					UDRP_Helpers.RaiseError(ref errSource, ref errProc);
				}
				ProjectData.ClearProjectError();
				return null;
			}
		}

		private void ObjectControl_Activate()
		{
			
		}

		/// <summary>
		/// Always returns false.
		/// </summary>
		private bool ObjectControl_CanBePooled()
		{
			bool result = false;
			return result;
		}

		private void ObjectControl_Deactivate()
		{
			
		}

		/// <summary>
		/// The abort vote is cast only when the object runs inside a COM+ transaction; outside one,
		/// this call does nothing.
		/// </summary>
		private void SetAbort()
		{
			if (ContextUtil.IsInTransaction)
			{
				ContextUtil.SetAbort();
			}
		}

		/// <summary>
		/// The commit vote is cast only inside a COM+ transaction, like SetAbort.
		/// </summary>
		private void SetComplete()
		{

			if (ContextUtil.IsInTransaction)
			{
				ContextUtil.SetComplete();
			}
		}

		/// <summary>
		/// Replaces a receipt's distribution list in RetailPriceDistribute with the targets in
		/// arrDetail, using one SQL batch. Targets kept from the old list keep their existing rows.
		/// Targets that were dropped are deleted, and new targets are inserted with fbitExport 0.
		/// For example, old stores {A,B} and new stores {B,C} delete A, insert C and leave B
		/// untouched. Each target's account comes from arrDetailCounntID when it is not blank, and
		/// otherwise from AccountID. Returns true and votes commit on success.
		/// </summary>
		private bool AddAllUpdateData(Connection Conn, string AccountID, string ReceiptID, string ReceiptType, string strType, ref string strErr, object arrDetail, object arrDetailCounntID)
		{
			bool result = false;
			try
			{


				Command strSql = null;
				string tmpFchrAccountID = "";
				int I = 0;
				string TmpUniID = "";

				Recordset rs = null;
				string strSql_AddDetail = "";
				//插入记录

				strSql_AddDetail = " create table #XGRetailPrice(fchrQuoteID uniqueidentifier,fchrID uniqueidentifier)";
				// #NewItem and #OldItem share the same layout so they can be joined on quote,
				// receipt type and target to work out the difference.
				strSql_AddDetail += "\r\n create table #NewItem(fchrAccountID uniqueidentifier,fchrQuoteID uniqueidentifier,fchrdetailID uniqueidentifier,fchrReceiptType varchar(30),fchrType char(1),fchrID uniqueidentifier,fdtmDate DateTime)";
				strSql_AddDetail += "\r\n create table #OldItem(fchrAccountID uniqueidentifier,fchrQuoteID uniqueidentifier,fchrdetailID uniqueidentifier,fchrReceiptType varchar(30),fchrType char(1),fchrID uniqueidentifier,fdtmDate DateTime)";
				// Takes a snapshot of the receipt's current rows before anything changes; both the
				// delete and the insert below compare against this copy.
				strSql_AddDetail += "\r\n insert into #OldItem select fchrAccountID,fchrQuoteID,fchrdetailID,fchrReceiptType,fchrType,fchrID,fdtmDate from RetailPriceDistribute where fchrQuoteID='" + SqlText(ReceiptID) + "' AND fchrReceiptType='" + SqlText(ReceiptType) + "'";

				{
					var forEndVar = Information.UBound(((Array) arrDetail), 1);
					for (I = 0; I <= forEndVar; I++)
					{
						// A fresh GUID is fetched from the server for every slot, including blank
						// slots that are then skipped. This costs one round trip per array
						// element.
						rs = Conn.Execute("SELECT NEWID()", out object RecordsAffected);
						TmpUniID = Conversions.ToString(rs.Fields[0].Value);
						// Blank target IDs are skipped, so blank Row IDs never produce a
						// distribution row.
						if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrDetail, new object[]{I}, null))), "", false) != 0)
						{
							// The account array is indexed with the same I; a blank entry falls
							// back to the AccountID argument.
							if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrDetailCounntID, new object[]{I}, null))), "", false) != 0)
							{
								tmpFchrAccountID = Conversions.ToString(NewLateBinding.LateIndexGet(arrDetailCounntID, new object[]{I}, null));
							}
							else
							{
								tmpFchrAccountID = AccountID;

							}

							strSql_AddDetail = strSql_AddDetail + "\r\n" + " INSERT INTO #NewItem(fchrAccountID,fchrQuoteID,fchrdetailID,fchrReceiptType,fchrType,fchrID,fdtmDate) " +
											"VALUES('" + SqlText(tmpFchrAccountID) + "','" + SqlText(ReceiptID) + "','" + TmpUniID + "','" + SqlText(ReceiptType) + "','" + SqlText(strType) + "','" + SqlText(Conversions.ToString(NewLateBinding.LateIndexGet(arrDetail, new object[]{I}, null))) + "',GETDATE())";
						}

					}
				} if (Operators.CompareString(ReceiptType.ToLower(), "retailprice", false) == 0)
				{
					// For retail price tables, first records which price tables currently hold any
					// of the new stores. The later cleanup can then reset their assigned flag once
					// they have lost those stores.
					strSql_AddDetail = strSql_AddDetail + "\r\n Insert Into #XGRetailPrice select fchrQuoteID,fchrID from RetailPriceDistribute where fchrID in (select fchrID from #NewItem) And fchrReceiptType='RetailPrice';";
				}
				// The right join keeps every old row; rows without a matching new target
				// (n.fchrdetailID is null) are the ones deleted.
				strSql_AddDetail = strSql_AddDetail + "\r\n delete from RetailPriceDistribute where fchrdetailID in (select o.fchrdetailID from #NewItem n right join #OldItem o on n.fchrQuoteID=o.fchrQuoteID and n.fchrReceiptType=o.fchrReceiptType and n.fchrID=o.fchrID where n.fchrdetailID is null)";
				// The left join keeps every new row; only those with no old match (o.fchrdetailID
				// is null) are inserted, with the generated detail ID and fbitExport 0.
				strSql_AddDetail = strSql_AddDetail + "\r\n INSERT INTO RetailPriceDistribute (fchrdetailID,fchrQuoteID,fchrID,fchrType,fchrAccountID,fbitExport,fchrReceiptType,fdtmDate)";
				strSql_AddDetail = strSql_AddDetail + " select n.fchrdetailID,n.fchrQuoteID,n.fchrID,n.fchrType,n.fchrAccountID,0 as fbitExport,n.fchrReceiptType,n.fdtmDate from #NewItem n left join #OldItem o on n.fchrQuoteID=o.fchrQuoteID and n.fchrReceiptType=o.fchrReceiptType and n.fchrID=o.fchrID where o.fchrdetailID is null";
				if(Operators.CompareString(ReceiptType.ToLower(), "retailprice", false) == 0)
				{
					// A store can belong to only one retail price table, so the new stores are
					// removed from every other RetailPrice receipt.
					strSql_AddDetail = strSql_AddDetail + "\r\n delete from RetailPriceDistribute where fchrID in (select fchrID from #NewItem) And fchrReceiptType='RetailPrice' and fchrQuoteID<>'" + SqlText(ReceiptID) + "';";
					// Other price tables in #XGRetailPrice that now have no RetailPrice
					// distribution rows at all get fbitAssigned reset from 1 to 0.
					strSql_AddDetail =strSql_AddDetail + "\r\n Update RetailPrice Set fbitAssigned=0 From #XGRetailPrice X Where RetailPrice.fchrQuoteID=X.fchrQuoteID And RetailPrice.fbitAssigned=1 And Not Exists(Select 0 From RetailPriceDistribute D With(Nolock) Where D.fchrQuoteID=X.fchrQuoteID And fchrReceiptType='RetailPrice');";
				}
				// The ToLower comparison makes the receipt-type match case-insensitive. A null
				// ReceiptType throws here and is handled by the catch, which returns false.
				if (Operators.CompareString(ReceiptType.ToLower(), "rechargepromotionploy", false) == 0)
				{
				   strSql_AddDetail += "\r\n declare @beginDate datetime ";
				   strSql_AddDetail += "\r\ndeclare @endDate datetime";
				   strSql_AddDetail += "\r\ndeclare @fchrRechargePloyID uniqueidentifier";
				   
				   strSql_AddDetail += "\r\ncreate table #T(fchrRechargePloyID uniqueidentifier)";
				   strSql_AddDetail += "\r\ncreate table #T1(fchrID uniqueidentifier,fchrQuoteID uniqueidentifier)";
                   // Loads this recharge policy's start and end dates into variables so the next
                   // statement can find other policies whose periods match.
                   strSql_AddDetail += "\r\n select @beginDate=fdtmStartDate,@endDate=fdtmEndDate from RechargePromotionPloy  with(nolock) where fchrRechargePloyID='" + SqlText(ReceiptID) + "';";
                   // Another policy is selected if its whole period lies inside this one, or if
                   // this policy's end date falls within its period. The policy being saved is
                   // excluded.
                   strSql_AddDetail += "\r\ninsert into #T  select fchrRechargePloyID from RechargePromotionPloy with(nolock) where ((fdtmStartDate>=@beginDate and fdtmEndDate<=@endDate) or (@endDate >=fdtmStartDate and  @endDate<= fdtmEndDate))  and fchrRechargePloyID<>'" + SqlText(ReceiptID) + "';";
                   // Collects the rows of those other policies whose target is in either the new
                   // or the old list of this receipt.
                   strSql_AddDetail += "\r\ninsert into #T1 select fchrID,fchrQuoteID from RetailPriceDistribute  rd  with(nolock)    inner join  #T  on rd.fchrQuoteID =#T.fchrRechargePloyID ";
				   strSql_AddDetail += "\r\nwhere (rd.fchrID in (select fchrID from #NewItem ) or rd.fchrID in (select fchrID from #OldItem))";
                   // Removes those rows, so a store is not left on two overlapping recharge
                   // policies.
                   strSql_AddDetail += "\r\n delete from RetailPriceDistribute from RetailPriceDistribute  rpd inner join  #T1 on rpd.fchrID=#T1.fchrID and rpd.fchrQuoteID=#T1.fchrQuoteID";
                   strSql_AddDetail += "\r\n drop table #T ;drop table #T1";
				}
				// The temp tables are dropped at the end of the same batch; #XGRetailPrice was
				// created for every receipt type, so it is always dropped too.
				strSql_AddDetail = strSql_AddDetail + "\r\n drop table #OldItem; drop table #NewItem; drop table #XGRetailPrice;";

				// The whole batch goes to the server as one command text, so the temp tables exist
				// for every statement in it.
				strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSql_AddDetail;
				
				strSql.Execute(out object RowsAffected);
				strSql = null;

				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				// Any failure, including a SQL error raised by the batch, votes abort. strErr is
				// filled only if it is still empty.
				SetAbort();

				if (Operators.CompareString(strErr, "", false) == 0)
				{
					strErr = "增加数据发生未知错误！";
				}
				result = false;
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Inserts one RetailPriceDistribute row per non-blank entry of arrDetail, all under
		/// AccountID. Nothing already stored is removed or compared first. Returns true and votes
		/// commit on success, or false with strErr on failure.
		/// </summary>
		private bool AddAllData(Connection Conn, string AccountID, string ReceiptID, string ReceiptType, string strType, ref string strErr, object arrDetail)
		{
			bool result = false;
			try
			{


				Command strSql = null;
				string tmpSqlDetail = "";
				int I = 0;
				string TmpUniID = "";

				Recordset rs = null;
				//插入记录
				{
					// Information.UBound reads the upper bound of dimension 1, so a one-slot array
					// from getXMLCard runs the loop once.
					var forEndVar = Information.UBound(((Array) arrDetail), 1);
					for (I = 0; I <= forEndVar; I++)
					{
						rs = Conn.Execute("SELECT NEWID()", out object RecordsAffected);
						TmpUniID = Conversions.ToString(rs.Fields[0].Value);


						// Blank entries still use up a generated GUID but add no statement.
						if (Operators.CompareString(Strings.Trim(Conversions.ToString(NewLateBinding.LateIndexGet(arrDetail, new object[]{I}, null))), "", false) != 0)
						{

							// The INSERT statements are joined with no separator; T-SQL accepts
							// statements placed one after another in a single batch.
							tmpSqlDetail = tmpSqlDetail + "INSERT INTO RetailPriceDistribute(fchrAccountID,fchrQuoteID,fchrdetailID,fchrReceiptType,fchrType,fchrID,fdtmDate) " +
											"VALUES('" + SqlText(AccountID) + "','" + SqlText(ReceiptID) + "','" + TmpUniID + "','" + SqlText(ReceiptType) + "','" + SqlText(strType) + "','" + SqlText(Conversions.ToString(NewLateBinding.LateIndexGet(arrDetail, new object[]{I}, null))) + "',GETDATE())";

						}

					}
				}

				// All collected inserts run as one command on the caller's connection.
				strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = tmpSqlDetail;
				strSql.Execute(out object RowsAffected);
				strSql = null;

				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				SetAbort();

				if (Operators.CompareString(strErr, "", false) == 0)
				{
					strErr = "增加数据发生未知错误！";
				}
				result = false;
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Runs the stored procedure dt_U8RM_InsertWFGiftPromotionDistributeInfo with account,
		/// whole-order discount, object type and object ID, all as quoted literals. Returns true
		/// when the connection's Errors collection is empty afterwards. This method casts no
		/// transaction vote.
		/// </summary>
		public bool InsertWFGiftPromotionDistributeInfo(Connection Conn, string AccountID, string WholeFavorableID, string ObjectType, string ObjectID, ref string strErr)
		{
			bool result = false;
			try
			{


				// Every argument is passed through SqlText and wrapped in quotes, so an empty
				// argument reaches the procedure as '' and not as NULL.
				string StrSql = "exec dt_U8RM_InsertWFGiftPromotionDistributeInfo '" + SqlText(AccountID) + "', '" + SqlText(WholeFavorableID) + "', '" + SqlText(ObjectType) + "', '" + SqlText(ObjectID) + "'";
				Conn.Execute(StrSql, out object RecordsAffected);
				// Conn.Errors can be filled without an exception being thrown; the first entry's
				// description is put into strErr and false is returned.
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：保存指定整单折扣相关赠品组合的新的分配信息！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					result = true;
					return result;
				}



				// This path is reached only when Errors was non-empty, so strErr is already set
				// and the fallback message is normally skipped.
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：保存指定整单折扣相关赠品组合的新的分配信息！\r\n详细信息：" + Information.Err().Description;
				}



				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：保存指定整单折扣相关赠品组合的新的分配信息！\r\n详细信息：" + Information.Err().Description;
				}

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Runs dt_U8RM_InsertDistribute to insert download-list entries for the receipt, and votes
		/// commit or abort depending on the connection's Errors collection. Returns true only when
		/// Errors is empty.
		/// </summary>
		public bool AddAllStroeToDistribute(Connection Conn, string AccountID, string ReceiptType, string AdjustType, string ReceiptID, ref string strErr)
		{
			bool result = false;
			try
			{


				// Arguments go in the order receipt type, account, receipt ID, adjust type; an
				// empty ReceiptID is sent as the SQL keyword Null instead of ''.
				string StrSql = "exec dt_U8RM_InsertDistribute '" + SqlText(ReceiptType) + "','" + SqlText(AccountID) + "'," + (Operators.CompareString(ReceiptID, "", false) == 0 ? "Null," : "'" + SqlText(ReceiptID) + "',") + "'" + SqlText(AdjustType) + "'";
				Conn.Execute(StrSql, out object RecordsAffected);
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：插入数据下载清单失败！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					// On success the method votes commit before returning true.
					result = true;
					SetComplete();
					return result;
				}



				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：插入数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();



				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：插入数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Runs dt_U8RM_DeleteDistributeData to remove earlier download-list entries. It checks
		/// errors and votes the same way as AddAllStroeToDistribute.
		/// </summary>
		private bool DeleteOldDistributeData(Connection Conn, string AccountID, string ReceiptType, string AdjustType, string ReceiptID, ref string strErr)
		{
			bool result = false;
			try
			{


				// Both AccountID and ReceiptID become SQL Null when empty, so the procedure gets
				// NULL for an unspecified filter; ReceiptType and AdjustType are always quoted.
				string StrSql = "exec dt_U8RM_DeleteDistributeData '" + SqlText(ReceiptType) + "'," + (Operators.CompareString(AccountID, "", false) == 0 ? "Null," : "'" + SqlText(AccountID) + "',") + (Operators.CompareString(ReceiptID, "", false) == 0 ? "Null," : "'" + SqlText(ReceiptID) + "',") + "'" + SqlText(AdjustType) + "'";
				Conn.Execute(StrSql, out object RecordsAffected);
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：删除原有数据下载清单失败！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					result = true;
					SetComplete();
					return result;
				}



				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除原有数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();



				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除原有数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Deletes every RetailPriceDistribute row for one account, receipt and receipt type.
		/// Returns true and votes commit, even when no rows matched.
		/// </summary>
		public bool DeleteAllData(Connection Conn, string AccountID, string ReceiptID, string ReceiptType, ref string strErr)
		{
			bool result = false;
			try
			{


				string strSQL = "DELETE FROM RetailPriceDistribute WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrQuoteID='" + SqlText(ReceiptID) + "' AND fchrReceiptType='" + SqlText(ReceiptType) + "'";
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				// Unlike most methods here, this catch always overwrites strErr, so an earlier
				// message is lost.
				strErr = "内部错误：删除旧的数据失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}



		/// <summary>
		/// Runs dt_U8RM_DeleteWFGiftPromotionDistributeInfo for an account and whole-order
		/// discount. The result follows Conn.Errors as in InsertWFGiftPromotionDistributeInfo, and
		/// no transaction vote is cast.
		/// </summary>
		public bool DeleteWFGiftPromotionDistributeInfo(Connection Conn, string AccountID, string WholeFavorableID, ref string strErr)
		{
			bool result = false;
			try
			{


				string StrSql = "exec dt_U8RM_DeleteWFGiftPromotionDistributeInfo '" + SqlText(AccountID) + "', '" + SqlText(WholeFavorableID) + "'";
				Conn.Execute(StrSql, out object RecordsAffected);
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：删除指定整单折扣相关赠品组合的旧的分配信息失败！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					result = true;
					return result;
				}



				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除指定整单折扣相关赠品组合的旧的分配信息失败！\r\n详细信息：" + Information.Err().Description;
				}



				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除指定整单折扣相关赠品组合的旧的分配信息失败！\r\n详细信息：" + Information.Err().Description;
				}

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Deletes the single distribution row whose detail ID is DetailID; the detail ID is the
		/// per-row GUID set when rows are inserted.
		/// </summary>
		private bool DeleteOneData(Connection Conn, string DetailID, ref string strErr)
		{
			bool result = false;
			try
			{


				string strSQL = "DELETE FROM RetailPriceDistribute WHERE  fchrdetailID='" + SqlText(DetailID) + "'";
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				 strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：删除记录失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Calls the stored procedure dbo.dt_U8RM_RetailPriceDistribute and returns its recordset,
		/// which the caller owns. strSelectType is set to the first field of the first row, or ""
		/// if there are no rows. On error it returns null, sets strSelectType to "" and overwrites
		/// strErr.
		/// </summary>
		private Recordset getAllDataByID(Connection Conn, string AccountID, string ReceiptID, string ReceiptType, ref string strSelectType, ref string strErr)
		{
			Command strSql = null;
			try
			{
				strSql = new Command();
				Recordset rs = new Recordset();
				strSql.CommandText = "dbo.dt_U8RM_RetailPriceDistribute";
				strSql.CommandType = CommandTypeEnum.adCmdStoredProc;
				strSql.CommandTimeout = 200;
				// Each empty filter is sent as DBNull. ReceiptID and AccountID are typed as GUIDs,
				// so a non-empty value that is not a GUID fails in Execute and ends in the catch.
				strSql.Parameters.Append(strSql.CreateParameter("@ReceiptID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, Interaction.IIf(Operators.CompareString(ReceiptID, "", false) == 0, System.DBNull.Value, ReceiptID)));
				strSql.Parameters.Append(strSql.CreateParameter("@AccountID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, Interaction.IIf(Operators.CompareString(AccountID, "", false) == 0, System.DBNull.Value, AccountID)));
				strSql.Parameters.Append(strSql.CreateParameter("@ReceiptType", DataTypeEnum.adBSTR, ParameterDirectionEnum.adParamInput, 0, Interaction.IIf(Operators.CompareString(ReceiptType, "", false) == 0, System.DBNull.Value, ReceiptType)));
				strSql.ActiveConnection = Conn;
				rs.CursorLocation = CursorLocationEnum.adUseClient;
				rs.LockType = LockTypeEnum.adLockReadOnly;
				rs.CursorType = CursorTypeEnum.adOpenKeyset;
				// The recordset returned by Execute replaces the one set up just above, so the
				// returned object is the one Execute created.
				rs = strSql.Execute(out object RecordsAffected);
				// Only the first row's field 0 is read here; the cursor is left on that row for
				// the caller.
				if (rs.EOF)
				{
					strSelectType = "";
				}
				else
				{
					strSelectType = Conversions.ToString(rs.Fields[0].Value);
				}
				Recordset result = rs;
				strSql = null;
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Recordset result = null;
				strSql = null;
				strSelectType = "";
				strErr = "内部错误：获取数据列表失败！\r\n详细信息：" + Information.Err().Description;
				ProjectData.ClearProjectError();
				return result;
			}

		}

		/// <summary>
		/// Turns a recordset into &lt;Body&gt;&lt;Row ID=.. Code=.. Name=../&gt;...&lt;/Body&gt;,
		/// taking fields 1, 2 and 3 of each row. Field 0, which getAllDataByID reads as the select
		/// type, is not copied. An empty recordset yields "&lt;Body/&gt;". On error it returns null
		/// and overwrites strErr.
		/// </summary>
		private string TransListXML(ref Recordset rs, ref string strErr)
		{
			string result = null;

			try
			{
				MSXML2.DOMDocument xml = new MSXML2.DOMDocument();
				MSXML2.DOMDocument tmpxml = new MSXML2.DOMDocument();

				xml.loadXML("<Body/>");
				// MoveFirst is called only when there is a current row, because an empty recordset
				// has no row to move to.
				if (! rs.EOF)
				{
					rs.MoveFirst();
				}
				while (true)
				{
					if (rs.EOF)
					{
						break;
					}
					// tmpxml is reloaded on each pass, so each row gets its own new element before
					// it is appended.
					tmpxml.loadXML("<Row/>");
					tmpxml.documentElement.setAttribute("ID", rs.Fields[1].Value);
					tmpxml.documentElement.setAttribute("Code", rs.Fields[2].Value);
					tmpxml.documentElement.setAttribute("Name", rs.Fields[3].Value);

					xml.documentElement.appendChild(tmpxml.documentElement);

					rs.MoveNext();
				}
				result = xml.xml;


				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				strErr = "内部错误：将记录集转换到XML出错！\r\n详细信息：" + Information.Err().Description;
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Given a recharge policy ID and a comma-separated list of store IDs in the input XML,
		/// finds which of those stores are already on another recharge policy. The other policy
		/// must have a matching period, tested the same way as in AddAllUpdateData. Matches are
		/// returned in OutXmlData as &lt;Data&gt; containing one &lt;Row&gt;(code)name&lt;/Row&gt;
		/// per store. The return value itself stays null. On failure OutXmlData is "", ErrDesc
		/// holds the message and the transaction is voted to abort.
		/// </summary>
		public object RechargeDistributeCheck(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
		{
			object result = null;
			System.Data.SqlClient.SqlConnection SqlConn = null;
			string strErr = "";

			try
			{


				MSXML2.DOMDocument InXML = new MSXML2.DOMDocument();
				MSXML2.DOMDocument OutXML = new MSXML2.DOMDocument();

				//获取连接
				object Obj = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""));
				// Arguments for the late-bound getConn_NET call. The CopyBack flags mark slots 0
				// and 3 as by-reference, so changes the callee makes there are copied back into
				// UserInfo and ErrDesc just below.
				object[] Args = new object[]{UserInfo, "", "", ErrDesc};
				bool[] CopyBack = new bool[]{true, false, false, true};


				object argInstance = RuntimeHelpers.GetObjectValue(Obj);
				// getConn_NET returns a connection string, which is then opened as a SqlClient
				// connection; this method does not use the ADO Connection the other methods take.
				object ret = NewLateBinding.LateGet(argInstance, null, "getConn_NET", Args, null, null, CopyBack);
				if (CopyBack[0])
				{
					UserInfo = (string) Conversions.ChangeType(RuntimeHelpers.GetObjectValue(Args[0]), typeof(string));
				}
				if (CopyBack[3])
				{
					ErrDesc = RuntimeHelpers.GetObjectValue(Args[3]);
				}
				string ConnStr = Conversions.ToString(ret);
				SqlConn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(ConnStr);
				if (SqlConn != null || Operators.CompareString(strErr, "", false) == 0)
				{
					if (!InXML.loadXML(Conversions.ToString(InXmlData)))
					{
						strErr = "XML文档语法错误！";
					}
					else
					{
						 MSXML2.IXMLDOMElement xmlNode = null;
						 string fchrQuoteID = "", fchrStoreDefineID = "";
						// Both inputs are read from the Value attribute of child elements under
						// Data; a missing element gives "".
						xmlNode = (MSXML2.IXMLDOMElement)InXML.selectSingleNode("Data/fchrQuoteID");
						if (xmlNode == null)
						{
							fchrQuoteID = "";
						}
						else
						{
							fchrQuoteID = Conversions.ToString(xmlNode.getAttribute("Value"));
						}
                        xmlNode = (MSXML2.IXMLDOMElement)InXML.selectSingleNode("Data/fchrStoreDefineID");
                        if (xmlNode == null)
                        {
                            fchrStoreDefineID = "";
                        }
                        else
                        {
                            // The store list is quoted as a whole and then each comma is replaced
                            // by ',' so that "s1,s2" becomes ('s1','s2'), ready for the IN clause
                            // below.
                            fchrStoreDefineID = SqlText(Conversions.ToString(xmlNode.getAttribute("Value")));
                            fchrStoreDefineID = fchrStoreDefineID.Replace(",", "','");
                            fchrStoreDefineID = "('" +fchrStoreDefineID  + "')";
                        }
                         string str="";
						// With an empty policy ID no query runs and the output is just
						// "<Data></Data>".
						if (Operators.CompareString(fchrQuoteID, "", false) != 0)
						{
							string strSQL = "";
							strSQL += "\r\n declare @beginDate datetime ";
							strSQL += "\r\ndeclare @endDate datetime";
							strSQL += "\r\ndeclare @fchrRechargePloyID uniqueidentifier";

							strSQL += "\r\ncreate table #T(fchrRechargePloyID uniqueidentifier)";
							strSQL += "\r\ncreate table #T1(fchrID uniqueidentifier)";
							strSQL += "\r\n select @beginDate=fdtmStartDate,@endDate=fdtmEndDate from RechargePromotionPloy  with(nolock) where fchrRechargePloyID='" + SqlText(fchrQuoteID) + "';";
							// Other recharge policies are matched on period exactly as in
							// AddAllUpdateData: contained in this policy's range, or containing
							// its end date. The policy itself is excluded.
							strSQL += "\r\ninsert into #T  select fchrRechargePloyID from RechargePromotionPloy with(nolock) where ((fdtmStartDate>=@beginDate and fdtmEndDate<=@endDate) or (@endDate >=fdtmStartDate and  @endDate<= fdtmEndDate))  and fchrRechargePloyID<>'" + SqlText(fchrQuoteID) + "';";
							// DISTINCT keeps a store listed only once, even if several other
							// policies hold it.
							strSQL += "\r\ninsert into #T1 select distinct fchrID from RetailPriceDistribute  rd  with(nolock)    inner join  #T  on rd.fchrQuoteID =#T.fchrRechargePloyID ";
                            strSQL += "\r\nwhere rd.fchrID in " + fchrStoreDefineID;
                            // Turns the matching store IDs into store code and name for the
                            // message rows.
                            strSQL += "\r\n  select fchrStoreCode,fchrStoreName from StoreDefine sd with(nolock) inner join #T1 on sd.fchrStoreDefineID= #T1.fchrID  ";
							strSQL += "\r\n drop table #T ;drop table #T1";
                            DataTable Dt = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(SqlConn, strSQL);
							int K = 0;
							{
								var forEndVar = Dt.Rows.Count - 1;
								// Each store adds one line of the form <Row>(code)name </Row>.
								// Code and name are inserted without XML escaping.
								for (K = 0; K <= forEndVar; K++)
								{
									str = str + "\r\n <Row>("+Dt.Rows[K]["fchrStoreCode"].ToString() + ")" + Dt.Rows[K]["fchrStoreName"].ToString() + " </Row> ";
								}
							}
						}
						SqlConn.Close();
						SqlConn = null;

                        // OutXmlData is set only on this success path; every failure path sets it
                        // to "".
                        OutXmlData = "<Data>" + str  + "</Data>";



						SetComplete();
						return result;
					}
				}
				// Reached only when the input XML failed to parse; strErr then holds the
				// syntax-error message, which the else branch below copies into ErrDesc.
				if (SqlConn != null)
				{
					SqlConn.Close();
					SqlConn = null;
				}
				// An empty strErr means the failure was not one of this method's own checks, so
				// the current Err description is reported and RaiseError is called.
				if (Operators.CompareString(strErr, "", false) == 0)
				{
					ErrDesc = "系统错误：" + Information.Err().Description;
					string errSource = myUnhandledError;
					string errProc = "RechargeDistributeCheck Function";
					UDRP_Helpers.RaiseError(ref errSource, ref errProc);
				}
				else
				{
					ErrDesc = Strings.Trim(strErr);
				}
				OutXmlData = "";

				SetAbort();
				return result;
			}
			catch (Exception exc)
			{
				// Closes the SqlClient connection if it was opened, then reports and aborts the
				// same way as the non-exception failure path.
				ProjectData.SetProjectError(exc);
				if (SqlConn != null)
				{
					SqlConn.Close();
					SqlConn = null;
				}
				if (Operators.CompareString(strErr, "", false) == 0)
				{
					ErrDesc = "系统错误：" + Information.Err().Description;
					string errSource = myUnhandledError;
					string errProc = "RechargeDistributeCheck Function";
					UDRP_Helpers.RaiseError(ref errSource, ref errProc);
				}
				else
				{
					ErrDesc = Strings.Trim(strErr);
				}
				OutXmlData = "";

				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Acts only when the store already has a direct (fchrType '0') RetailPrice distribution
		/// row for this price table under this account. In that case the store's RetailPrice entry
		/// in DistributeData is replaced with one new pending row (fbitExport 0), and the price
		/// table is marked assigned. If no such row exists, nothing changes and the method still
		/// returns true.
		/// </summary>
		private bool NewSetDistribute(Connection Conn, string AccountID, string StoreID, string RetailPriceID, ref string strErr)
		{
			bool result = false;
			try
			{

				// The IF EXISTS check and the BEGIN...END block run as one batch on the server, so
				// the three writes happen only together.
				string strSQL = "IF EXISTS(select 0 from dbo.RetailPriceDistribute WITH(NOLOCK) where fchrReceiptType='RetailPrice' and fchrQuoteID='" + SqlText(RetailPriceID) + "' and fchrAccountID='" + SqlText(AccountID) + "' and fchrID='" + SqlText(StoreID) + "' and fchrType='0')\r\n";
				strSQL = strSQL + " BEGIN\r\n";
                // Removes every existing RetailPrice download entry for this store, whichever
                // price table it came from, so the store is left with a single entry.
                strSQL = strSQL + " delete from dbo.DistributeData where fchrDataItem='RetailPrice' and fchrStoreID='" + SqlText(StoreID) + "' and fchrAccountID='" + SqlText(AccountID) + "'\r\n";
                strSQL = strSQL + " INSERT DistributeData (fchrAccountID, fchrStoreID, fdtmLastModifyTime, fchrDataItemID, fbitExport, fchrQuoteID, fchrdetailID, fchrDataItem) VALUES ('" + SqlText(AccountID) + "', '" + SqlText(StoreID) + "', GETDATE(), NULL, 0, '" + SqlText(RetailPriceID) + "', NEWID(), 'RetailPrice') \r\n";
				// The assigned flag is set on the price table by quote ID alone, without an
				// account filter.
				strSQL = strSQL + " update RetailPrice set fbitAssigned=1, fdtmAssigned=getDate() WHERE fchrQuoteID='" + SqlText(RetailPriceID) + "'\r\n";
				strSQL = strSQL + " END";
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：新分配（指定门店价格表）写入待下载数据失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Removes this store's RetailPrice distribution row for one price table under one account.
		/// Returns true even if no row matched.
		/// </summary>
		private bool DeleteStoreDistributeRetailPrice(Connection Conn, string AccountID, string StoreID, string RetailPriceID, ref string strErr)
		{
			bool result = false;
			try
			{


				string strSQL = "DELETE FROM RetailPriceDistribute WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrID='" + SqlText(StoreID) + "' AND fchrQuoteID='" + SqlText(RetailPriceID) + "' AND fchrReceiptType='RetailPrice'";
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
		 		strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：删除旧的数据失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Adds one direct RetailPrice distribution row (fchrType "0") linking the store to the
		/// price table, with a detail GUID fetched from the server first.
		/// </summary>
		private bool InsertStoreDistributeRetailPrice(Connection Conn, string AccountID, string StoreID, string RetailPriceID, ref string strErr)
		{
			bool result = false;
			try
			{
				Command strSql = null;
				Recordset rs = null;
				string TmpUniID = "";

				// The GUID comes from a separate SELECT NEWID() round trip and is put into the
				// INSERT as a literal; RecordsAffected is declared here and reused by the later
				// Execute.
				rs = Conn.Execute("SELECT NEWID()", out object RecordsAffected);
				TmpUniID = Conversions.ToString(rs.Fields[0].Value);

				string StrSql_AddDetail = "INSERT INTO RetailPriceDistribute(fchrAccountID, fchrQuoteID, fchrdetailID, fchrReceiptType, fchrType, fchrID, fdtmDate) " +
										 "VALUES('" + SqlText(AccountID) + "', '" + SqlText(RetailPriceID) + "', '" + TmpUniID + "', 'RetailPrice', '" + Conversions.ToString(0) + "', '" + SqlText(StoreID) + "', GETDATE())";
				strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = StrSql_AddDetail;
				strSql.Execute(out RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：删除旧的数据失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Returns the receipt ID of a RetailPrice distribution that the view
		/// vw_U8RM_GetDistributeStore links to the store, or "" if none exists or the query fails.
		/// </summary>
		private string GetDistributeStore(Connection Conn, string AccountID, string StoreID, ref string strErr)
		{
			string result = null;
			Command strSql = null;
			try
			{


				// TOP 1 has no ORDER BY, so if several rows match, the server decides which one is
				// returned.
				string strSQL = "Select top 1 fchrReceiptID FROM vw_U8RM_GetDistributeStore WITH (NOLOCK) WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrStoreDefineID='" + SqlText(StoreID) + "' AND fchrReceiptType='RetailPrice'";
				strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				Recordset rs = strSql.Execute(out object RecordsAffected);
				// An empty result gives "" without touching strErr, so a caller cannot tell "no
				// price table" from success by strErr alone.
				if (rs.EOF)
				{
					result = "";
				}
				else
				{
					result = Strings.Trim(Conversions.ToString(rs.Fields[0].Value));
				}
				strSql = null;
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				strSql = null;
				result = "";
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：获取指定门店对应的零售价格表失败！\r\n详细信息：" + Information.Err().Description;
				}

				ProjectData.ClearProjectError();
				return result;
			}

		}

		/// <summary>
		/// Returns the fchrType of one distribution row for the receipt, trimmed. If the receipt
		/// has no distribution rows, it returns "" and strErr holds a fixed "distribution info does
		/// not exist" message.
		/// </summary>
		private string GetDistributeType(Connection Conn, string ReceiptType, string AccountID, string ID, ref string strErr)
		{
			string result = null;
			Command strSql = null;
			try
			{


				// fchrType is read from any one row, since TOP 1 has no ORDER BY.
				string strSQL = "Select top 1 fchrType FROM RetailPriceDistribute WITH (NOLOCK) WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrQuoteID='" + SqlText(ID) + "' AND fchrReceiptType='" + SqlText(ReceiptType) + "'";
				strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				Recordset rs = strSql.Execute(out object RecordsAffected);
				// strErr is set here, so the generic fallback below is skipped on this path.
				if (rs.EOF)
				{
					strErr = "单据分配信息不存在，无法分配！";
				}
				else
				{
					result = Strings.Trim(Conversions.ToString(rs.Fields[0].Value));
					strSql = null;
					return result;
				}

				strSql = null;
				result = "";
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：获取单据分配类型失败！\r\n详细信息：" + Information.Err().Description;
				}
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				strSql = null;
				result = "";
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：获取单据分配类型失败！\r\n详细信息：" + Information.Err().Description;
				}
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Removes other receipts' direct (fchrType '0') rows for stores that this receipt also
		/// targets, so a store ends up on only one receipt of the type. The method does not cast a
		/// transaction vote. Returns true when the batch runs without error.
		/// </summary>
		private bool DeleteDistributed(Connection Conn, string ReceiptType, string AccountID, string ID, string strType, ref string strErr)
		{
			bool result = false;
			try
			{


				string CondStr = "";
				// The strType value chooses how "this receipt's stores" is worked out: "0" means
				// its own fchrID values are store IDs. Anything else means its fchrID values are
				// store-type IDs, which are expanded to stores through StoreDefine and StoreType.
				if (Operators.CompareString(Strings.Trim(strType), "0", false) == 0)
				{
					CondStr = "DELETE FROM RetailPriceDistribute WHERE fchrType='0' AND fchrReceiptType='" + SqlText(ReceiptType) + "' AND fchrQuoteID <> '" + SqlText(ID) + "' AND fchrID IN" + "( SELECT fchrID from RetailPriceDistribute a WITH(NOLOCK) WHERE a.fchrType='0' AND a.fchrQuoteID='" + SqlText(ID) + "' AND a.fchrReceiptType='" + SqlText(ReceiptType) + "')";

				}
				else
				{
					// When this receipt targets store types, the stores in those types are cleared
					// from other receipts' direct store rows.
					CondStr = "DELETE FROM RetailPriceDistribute WHERE fchrType='0' AND fchrReceiptType='" + SqlText(ReceiptType) + "' AND fchrQuoteID <> '" + SqlText(ID) + "' AND fchrID IN" + "( SELECT DISTINCT a.fchrStoreDefineID FROM StoreDefine a WITH(NOLOCK) INNER JOIN StoreType b WITH(NOLOCK) ON a.fchrStoreType=b.fchrStoreType INNER JOIN RetailPriceDistribute c WITH(NOLOCK) ON b.fchrStoreTypeID=c.fchrID AND c.fchrQuoteID='" + SqlText(ID) + "' AND c.fchrReceiptType='" + SqlText(ReceiptType) + "')";
					// Then other receipts' non-direct rows for the same target IDs, such as store
					// types, are deleted as well. The two DELETEs are joined with a space and run
					// as one batch.
					CondStr = CondStr + " DELETE FROM RetailPriceDistribute WHERE fchrType<>'0' AND fchrReceiptType='" + SqlText(ReceiptType) + "' AND fchrQuoteID <> '" + SqlText(ID) + "' AND fchrID IN" + "( SELECT fchrID from RetailPriceDistribute a WITH(NOLOCK) WHERE a.fchrType<>'0' AND a.fchrQuoteID='" + SqlText(ID) + "' AND a.fchrReceiptType='" + SqlText(ReceiptType) + "')";

				}
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = CondStr;
		   		strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;

				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除分配信息失败！\r\n详细信息：" + Information.Err().Description;
				}
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Deletes DistributeData download entries of this data item for every store the receipt
		/// reaches, under the given account. Stores are counted both through store-type rows
		/// (fchrType not '0', expanded by store type within the same account) and through direct
		/// store rows (fchrType '0'). No transaction vote is cast.
		/// </summary>
		private bool DeleteDistributeDataItem(Connection Conn, string ReceiptType, string AccountID, string ID, ref string strErr)
		{
			bool result = false;
			try
			{


				// The ReceiptType value is compared with fchrDataItem, so receipt type and data
				// item name must use the same text.
				string CondStr = "DELETE FROM DistributeData WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrDataItem='" + SqlText(ReceiptType) + "' AND fchrStoreID IN ";
				 CondStr = CondStr + "( SELECT c.fchrStoreDefineID AS fchrID from RetailPriceDistribute a WITH(NOLOCK) INNER JOIN StoreType b WITH(NOLOCK) ON b.fchrStoreTypeID=a.fchrID ";
				 CondStr = CondStr + " INNER JOIN StoreDefine c WITH(NOLOCK) ON c.fchrStoreType=b.fchrStoreType AND c.fchrAccountID=a.fchrAccountID ";
				 CondStr = CondStr + " WHERE a.fchrType<>'0' AND a.fchrAccountID='" + SqlText(AccountID) + "'  AND a.fchrQuoteID='" + SqlText(ID) + "' AND a.fchrReceiptType='" + SqlText(ReceiptType) + "'";
				 // UNION ALL combines the store-type expansion and the direct store IDs into one
				 // IN list; duplicates do no harm inside IN.
				 CondStr = CondStr + " Union All SELECT fchrID from RetailPriceDistribute a WITH(NOLOCK) ";
				 CondStr = CondStr + " WHERE a.fchrType='0' AND a.fchrAccountID='" + SqlText(AccountID) + "'  AND a.fchrQuoteID='" + SqlText(ID) + "' AND a.fchrReceiptType='" + SqlText(ReceiptType) + "')";
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = CondStr;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;

				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除分配信息失败！\r\n详细信息：" + Information.Err().Description;
				}
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Checks whether a receipt has a usable direct distribution row, meaning a type-0 row
		/// whose store is in use (fbitUsed=1). Returns true if so. Returns false with strErr set
		/// when no such row exists, or false with a line appended to strMSG when the target column
		/// comes back null. TableName, KeyName and NameF are passed through SqlName, so invalid
		/// names throw and are caught as a general failure.
		/// </summary>
		private bool IfDistributed(Connection Conn, string ReceiptType, string AccountID, string TableName, string KeyName, string NameF, string ID, ref object strMSG, ref string strErr)
		{
			bool result = false;
			Command strSql = null;
			try
			{


				string strSQL = "";
				// The first returned column is the receipt's display value, which appears in the
				// strMSG line: NameF when it is given, otherwise the key column.
				if (Operators.CompareString(Strings.Trim(NameF), "", false) == 0)
				{
					strSQL = "Select top 1 a." + SqlName(KeyName) + ",b.fchrID FROM " + SqlName(TableName) + " a WITH (NOLOCK) ";

				}
				else
				{
					strSQL = "Select top 1 a." + SqlName(NameF) + ",b.fchrID FROM " + SqlName(TableName) + " a WITH (NOLOCK) ";

				}
				// The distribution join matches on quote ID and receipt type only, not on the
				// table's key column; the WHERE clause ties the receipt row to the same ID.
				strSQL = strSQL + " LEFT OUTER JOIN RetailPriceDistribute b WITH(NOLOCK) ON b.fchrQuoteID='" + SqlText(ID) + "' AND b.fchrReceiptType='" + SqlText(ReceiptType) + "'";
				strSQL = strSQL + " LEFT OUTER JOIN StoreDefine SD WITH(NOLOCK) ON SD.fchrStoreDefineID=b.fchrID";
				// Filtering on b and SD in WHERE turns the outer joins into inner matches, so only
				// receipts with a type-0 row for a store in use return a row.
				strSQL = strSQL + " WHERE a." + SqlName(KeyName) + "='" + SqlText(ID) + "' AND b.fchrType=0 AND SD.fbitUsed=1";

				strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				Recordset rs = strSql.Execute(out object RecordsAffected);
				// No row means the receipt is gone, has no direct distribution, or only has stores
				// that were deleted or disabled; strErr gets a fixed message saying so.
				if (rs.EOF)
				{
					result = false;
					strErr = "单据或单据分配信息已不存在，或者原来分配的门店已删除或停用，无法分配！";

				}
				else
				{
					// A null target ID adds a line of the form "单据'<code>'没有选择分配对象！" to strMSG,
					// and the method returns false. strMSG is built up across calls, so several
					// receipts can be reported together.
					if (Information.IsDBNull(rs.Fields[1].Value))
					{
						result = true;
						string TmpCode = Strings.Trim(Conversions.ToString(rs.Fields[0].Value));
						strMSG = Operators.ConcatenateObject(Operators.AddObject(Operators.AddObject(Operators.AddObject(strMSG, "单据'"), TmpCode), "'没有选择分配对象！"), "\r\n");
						result = false;
					}
					else
					{
						result = true;
					}
					strSql = null;
					return result;
				}

				strSql = null;
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：判断是否可以分配失败！\r\n详细信息：" + Information.Err().Description;
				}
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				strSql = null;
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：判断是否可以分配失败！\r\n详细信息：" + Information.Err().Description;
				}
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Sets FieldName to NewFlag in TableName, using an ADO parameter for the value, for rows
		/// of one account. For the tables vipcardtype and vipcards (checked case-insensitively) the
		/// update has no WHERE clause, so it writes every row of the table. Returns true and votes
		/// commit on success.
		/// </summary>
		private bool SetExportFlag(Connection Conn, string AccountName, string TableName, string FieldName, string AccountID, string NewFlag, ref string strErr)
		{
			bool result = false;
			try
			{


				string strSQL = "";
				string tmpStr = Strings.LCase(TableName);
				// The names are compared in lower case, but the SQL uses the TableName as passed
				// in, after SqlName checks it.
				if (Operators.CompareString(tmpStr, "vipcardtype", false) == 0 | Operators.CompareString(tmpStr, "vipcards", false) == 0)
				{
					strSQL = "UPDATE " + SqlName(TableName) + " SET " + SqlName(FieldName) + "=?";
				}
				else
				{
					strSQL = "UPDATE " + SqlName(TableName) + " SET " + SqlName(FieldName) + "=? WHERE " + SqlName(AccountName) + "='" + SqlText(AccountID) + "'";
				}
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				// The ? placeholder takes this parameter. The size is at least 1 because ADO needs
				// a positive size for variable-length types: "" gives size 1, and null is sent as
				// DBNull.
				strSql.Parameters.Append(strSql.CreateParameter("@NewFlag", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, NewFlag == null ? 1 : Math.Max(NewFlag.Length, 1), NewFlag == null ? (object) System.DBNull.Value : NewFlag));
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：更新档案分配状态失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Marks a receipt as assigned by setting fbitAssigned=1 and fdtmAssigned to now on the row
		/// whose KeyName equals ReceiptID. Some tables get extra timestamp columns. Returns true
		/// and votes commit on success. StrWhere is accepted but not used in the SQL built here.
		/// </summary>
		private bool SetAssigned(Connection Conn, string TableName, string KeyName, string ReceiptID, string StrWhere, ref string strErr)
		{
			bool result = false;
			try
			{


				string strSQL = "";
				string tmpStr = Strings.LCase(TableName);
				// The lower-cased TableName chooses the branch; each branch except wholefavorable
				// uses TableName and KeyName as passed in.
				if (Operators.CompareString(tmpStr, "discountcard", false) == 0)
				{
					strSQL = "UPDATE " + SqlName(TableName) + " SET fbitAssigned=1, fdtmAssigned=getDate(), fdtmLastModifyTime=getdate() WHERE " + SqlName(KeyName) + "='" + SqlText(ReceiptID) + "'";

				}
				else if (Operators.CompareString(tmpStr, "priceadjust", false) == 0)
				{
					strSQL = "UPDATE " + SqlName(TableName) + " SET fbitAssigned=1 , fdtmAssigned=getDate() WHERE " + SqlName(KeyName) + "='" + SqlText(ReceiptID) + "'";

				}
				else if (Operators.CompareString(tmpStr, "wholefavorable", false) == 0)
				{
					// For wholefavorable, the table and key names are fixed in the SQL. Linked
					// Promotion rows are also marked assigned, but only when the discount's mode
					// is 2 and the promotion's type is 1. fchrTimeStamp gets style 121 text,
					// yyyy-mm-dd hh:mi:ss.mmm.
					strSQL = "update WholeFavorable set fbitAssigned=1, fdtmAssigned=getDate(), fchrTimeStamp=convert(varchar(50),getdate(),121) where fchrDiscountID='" + SqlText(ReceiptID) + "' " + "update Promotion set fbitAssigned=1, fdtmAssigned=getDate(), fchrTimeStamp=convert(varchar(50),getdate(),121) where fchrPromotionID IN ( select WFD.fchrPromotionID from WholeFavorableDetail WFD WITH(NOLOCK) inner join WholeFavorable WF WITH(NOLOCK) on WF.fchrDiscountID=WFD.fchrDiscountID and WF.fchrAccountID=WFD.fchrAccountID and WF.ftinDiscountMode=2 inner join Promotion P WITH(NOLOCK) on P.fchrPromotionID=WFD.fchrPromotionID where WFD.fchrDiscountID='" + SqlText(ReceiptID) + "' and P.ftinType=1 )";

				}
				else if (Operators.CompareString(tmpStr, "promotion", false) == 0)
				{
					// Promotion rows also get fchrTimeStamp refreshed, in the same style-121 text
					// format.
					strSQL = "UPDATE " + SqlName(TableName) + " SET fbitAssigned=1, fdtmAssigned=getDate(), fchrTimeStamp=convert(varchar(50),getdate(),121) WHERE " + SqlName(KeyName) + "='" + SqlText(ReceiptID) + "'";

				}
				else if (Operators.CompareString(tmpStr, "RechargePromotionPloy", false) == 0)
				{
					strSQL = "UPDATE " + SqlName(TableName) + " SET fbitAssigned=1, fdtmAssigned=getDate(), fchrTimeStamp=convert(varchar(50),getdate(),121) WHERE " + SqlName(KeyName) + "='" + SqlText(ReceiptID) + "'";

				}
				else
				{
					strSQL = "UPDATE " + SqlName(TableName) + " SET fbitAssigned=1, fdtmAssigned=getDate() WHERE " + SqlName(KeyName) + "='" + SqlText(ReceiptID) + "'";

				}
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：更新单据分配状态失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}
		/// <summary>
		/// Runs dt_U8RM_DeleteDistributeDataSingleStore to clear one store's earlier download
		/// entries. Empty AccountID, StoreID or ReceiptID are sent as Null. Returns true and votes
		/// commit only when Conn.Errors is empty.
		/// </summary>
		private bool DeleteOldDistributeData_SingleStore(Connection Conn, string AccountID, string StoreID, string ReceiptType, string AdjustType, string ReceiptID, ref string strErr)
		{
			bool result = false;
			try
			{


				// Argument order is receipt type, account, store, receipt ID, adjust type; the
				// procedure's parameter order must match.
				string StrSql = "exec dt_U8RM_DeleteDistributeDataSingleStore '" + SqlText(ReceiptType) + "'," + (Operators.CompareString(AccountID, "", false) == 0 ? "Null," : "'" + SqlText(AccountID) + "',") + (Operators.CompareString(StoreID, "", false) == 0 ? "Null," : "'" + SqlText(StoreID) + "',") + (Operators.CompareString(ReceiptID, "", false) == 0 ? "Null," : "'" + SqlText(ReceiptID) + "',") + "'" + SqlText(AdjustType) + "'";
				Conn.Execute(StrSql, out object RecordsAffected);
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：删除指定门店的原有数据下载清单失败！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					result = true;
					SetComplete();
					return result;
				}



				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除指定门店的原有数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();



				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：删除指定门店的原有数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Runs dt_U8RM_BaseDataInsertDistributeSingleStore to queue one data item's download for a
		/// single store. Empty ItemClassID is sent as NULL. Success depends on Conn.Errors and sets
		/// the transaction vote accordingly.
		/// </summary>
		private bool AddDataToDistribute_SingleStore(Connection Conn, string AccountID, string StoreID, string DataItem, string ItemClassID, ref string strErr)
		{
			bool result = false;
			try
			{


				// Argument order here is account, item class, data item, store, which differs from
				// the delete procedure above.
				string StrSql = "exec dt_U8RM_BaseDataInsertDistributeSingleStore '" + SqlText(AccountID) + "', " + (Operators.CompareString(ItemClassID, "", false) == 0 ? "NULL, " : "'" + SqlText(ItemClassID) + "', ") + "'" + SqlText(DataItem) + "', '" + SqlText(StoreID) + "'";
				Conn.Execute(StrSql, out object RecordsAffected);
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：插入指定门店的'门店档案'数据下载清单失败！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					result = true;
					SetComplete();
					return result;
				}



				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：插入指定门店的'门店档案'数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();



				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：插入指定门店的'门店档案'数据下载清单失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Sets fbitExport=1 on one store of one account in StoreDefine. Returns true and votes
		/// commit even if no row matched.
		/// </summary>
		private bool SetExportFlag_SingleStore(Connection Conn, string AccountID, string StoreID, ref string strErr)
		{
			bool result = false;
			try
			{


				string StrSql = "UPDATE StoreDefine SET fbitExport=1 WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrStoreDefineID='" + SqlText(StoreID) + "'";
				Command strSql = new Command();
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = StrSql;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：更新档案分配状态失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Runs dt_U8RM_ItemClassInsertDistributeInfo to record an item-class distribution for all
		/// stores in use. Empty ItemClassID is sent as NULL. Returns true and votes commit only
		/// when Conn.Errors is empty.
		/// </summary>
		public bool SaveDistributeInfo_ItemClassToAllVaildStore(Connection Conn, string AccountID, string ItemClassID, ref string strErr)
		{
			bool result = false;
			try
			{


				// Interaction.IIf evaluates both branches before choosing, so SqlText runs even
				// when ItemClassID is empty; the result is joined as an object and then turned
				// back into a string.
				string StrSQL = Conversions.ToString(Operators.ConcatenateObject("exec dt_U8RM_ItemClassInsertDistributeInfo '" + SqlText(AccountID) + "', ", Interaction.IIf(Operators.CompareString(ItemClassID, "", false) == 0, "NULL", "'" + SqlText(ItemClassID) + "'")));
				Conn.Execute(StrSQL, out object RecordsAffected);
				if (Conn.Errors.Count > 0)
				{
					strErr = "内部错误：插入零售商品类型表到全部有效门店的分配信息失败！\r\n详细信息：" + Conn.Errors[0].Description;
				}
				else
				{
					result = true;
					SetComplete();
					return result;
				}


				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：插入零售商品类型表到全部有效门店的分配信息失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();

				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
				{
					strErr = "内部错误：插入零售商品类型表到全部有效门店的分配信息失败！\r\n详细信息：" + Information.Err().Description;
				}
				SetAbort();

				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Deletes only the direct (fchrType '0') row that links one store to the item class under
		/// the given account and receipt type. Returns true even when nothing matched.
		/// </summary>
		public bool DeleteItemClassDistributeInfo_SingleStore(Connection Conn, string AccountID, string ItemClassID, string ReceiptType, string StoreID, ref string strErr)
		{
			bool result = false;
			try
			{


				Command strSql = new Command();
				string strSQL = "DELETE FROM RetailPriceDistribute  WHERE fchrAccountID='" + SqlText(AccountID) + "' AND fchrQuoteID='" + SqlText(ItemClassID) + "' AND fchrReceiptType='" + SqlText(ReceiptType) + "' AND fchrID='" + SqlText(StoreID) + "' AND fchrType='0'";
				strSql.let_ActiveConnection(Conn);
				strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = strSQL;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：删除指定门店的零售商品类型表分配信息失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Inserts a direct (fchrType '0') distribution row linking one store to the item class;
		/// the detail ID comes from NEWID() inside the same statement, so no extra round trip is
		/// needed.
		/// </summary>
		private bool AddItemClassDistributeInfo_SingleStore(Connection Conn, string AccountID, string ItemClassID, string ReceiptType, string StoreID, ref string strErr)
		{
			bool result = false;
			try
			{
				Command strSql = new Command();

				string StrSql = "INSERT INTO RetailPriceDistribute(fchrAccountID,fchrQuoteID,fchrdetailID,fchrReceiptType,fchrType,fchrID,fdtmDate) " + "VALUES('" + SqlText(AccountID) + "', '" + SqlText(ItemClassID) + " ', NEWID(), '" + SqlText(ReceiptType) + "', '0', '" + SqlText(StoreID) + "', GETDATE())";
				strSql.let_ActiveConnection(Conn);
                strSql.CommandType = CommandTypeEnum.adCmdText;
				strSql.CommandText = StrSql;
				strSql.Execute(out object RecordsAffected);
				strSql = null;
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：插入指定门店的零售商品类型表分配信息失败！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// Rebuilds the download queue for one quote on a SqlClient connection. It deletes every
		/// DistributeData row with that quote ID, then inserts one pending row (fbitExport 0) per
		/// non-blank store ID in the comma-separated StoreIDs. Everything runs as a single batch
		/// through UDataProvider.ExecuteNonQuery. A null StoreIDs throws at Split and ends in the
		/// catch, which returns false.
		/// </summary>
		public bool DealDistribute(System.Data.SqlClient.SqlConnection Conn, string AccountID, string StoreIDs, string strQuoteID, string strDataItem, ref string strErr)
		{
			bool result = false;
			try
			{


				// Splitting "s1,,s2" gives three entries; the empty middle one is skipped below,
				// so two rows are inserted.
				string[] ListStoreIDs = StoreIDs.Split(new[]{','});

				string StrSql = "";

				// The delete filters on quote ID only, so this quote's rows for every account and
				// data item are removed, not just those of strDataItem.
				StrSql = StrSql + " delete from  DistributeData where fchrQuoteID= '" + SqlText(strQuoteID) + "'\r\n";
				int i = 0;
				{
					var forEndVar = ListStoreIDs.Length - 1;
					for (i = 0; i <= forEndVar; i++)
					{
						// Entries are trimmed only for the blank test; the store ID written into
						// the INSERT is the untrimmed text, so " s2" is stored with its leading
						// space.
						if (Operators.CompareString(ListStoreIDs[i].Trim(), "", false) != 0)
						{
							// An empty AccountID is inserted as NULL. Each row gets its own
							// NEWID() detail ID and the current time.
							StrSql = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(StrSql + " INSERT DistributeData (fchrAccountID, fchrStoreID, fdtmLastModifyTime, fchrDataItemID, fbitExport, fchrQuoteID, fchrdetailID, fchrDataItem) VALUES (", Interaction.IIf(Operators.CompareString(AccountID, "", false) == 0, "NULL", "'" + SqlText(AccountID) + "'")), ", '"), SqlText(ListStoreIDs[i])), "', GETDATE(), NULL, 0, '"), SqlText(strQuoteID)), "', NEWID(), '" + SqlText(strDataItem) + "') "), "\r\n"));

						}
					}
				}
				UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Conn, StrSql);
				result = true;
				SetComplete();
				return result;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				strErr = "内部错误：处理分配出错！\r\n详细信息：" + Information.Err().Description;
				SetAbort();
				ProjectData.ClearProjectError();
				return result;
			}
		}

		/// <summary>
		/// COM dispatch interface that the class implements. Each member's DispId fixes the number
		/// late-bound COM clients use to call it, so existing numbers should stay unchanged when
		/// members are added or reordered. The GUID matches InterfaceId above.
		/// </summary>
		[ComVisible(true)]
		[Guid("5E0E055B-B43A-40D7-A090-ABC9CC6C67E4")]
		public interface _ClsDistribute
		{
			[DispId(1)]
			object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
			[DispId(2)]
			bool InsertWFGiftPromotionDistributeInfo(Connection Conn, string AccountID, string WholeFavorableID, string ObjectType, string ObjectID, ref string strErr);
			[DispId(3)]
			bool AddAllStroeToDistribute(Connection Conn, string AccountID, string ReceiptType, string AdjustType, string ReceiptID, ref string strErr);
			[DispId(4)]
			bool DeleteAllData(Connection Conn, string AccountID, string ReceiptID, string ReceiptType, ref string strErr);
			[DispId(5)]
			bool DeleteWFGiftPromotionDistributeInfo(Connection Conn, string AccountID, string WholeFavorableID, ref string strErr);
			[DispId(6)]
			object GetDistributeInfo(ref object UserInfo, [Optional] [DefaultParameterValue(null)] ref object ErrDesc, [Optional] [DefaultParameterValue(null)] ref object InXmlData, [Optional] [DefaultParameterValue(null)] ref object OutXmlData);
			[DispId(7)]
			object DeleteDistributeInfo(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(8)]
			object SaveDistributeInfo(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(9)]
			object RechargeDistributeCheck(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(10)]
			object SaveDistributeInfo_ByRetailPriceOnStore(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(11)]
			bool SetBaseInfoDistribute(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(12)]
			bool SetDistribute(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(13)]
			bool SetDistribute_SingleStore(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(14)]
			bool SetDistribute_ItemClass(Connection Conn, string AccountID, string StoreID, ref string ItemClassID, ref string ErrDesc);
			[DispId(15)]
			bool SetDistribute_ItemClass_forWeb(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
			[DispId(16)]
			bool SaveDistributeInfo_ItemClassToAllVaildStore(Connection Conn, string AccountID, string ItemClassID, ref string strErr);
			[DispId(17)]
			bool DeleteItemClassDistributeInfo_SingleStore(Connection Conn, string AccountID, string ItemClassID, string ReceiptType, string StoreID, ref string strErr);
			[DispId(18)]
			bool DealDistribute(System.Data.SqlClient.SqlConnection Conn, string AccountID, string StoreIDs, string strQuoteID, string strDataItem, ref string strErr);
		}
	}

}
