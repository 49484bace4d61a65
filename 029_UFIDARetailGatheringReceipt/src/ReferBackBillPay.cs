/*
 * Pre-fills the pay form with the settlement methods and amounts of the original retail voucher
 * being returned. FormPay must be set before Initialize, which passes the form's CoRetailVouchID
 * to SetReferBackData. That method sums, per settlement style, the gathering details written
 * against that voucher. For an owing customer whose gathering flag is off, it can instead load the
 * default settlement styles at zero. It then rebuilds the form's grid from those rows and
 * recomputes the form's real-money total.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;



namespace UFIDA.Retail.GatheringReceipt
{
	public class ReferBackBillPay
	{
		/// <summary>
		/// Holds a copy of the queried rows only when the query returns rows; if the method returns
		/// before the copy, the previous value stays.
		/// </summary>
		public DataTable referBackTable;

		private FormPay objFormPay;
		/// <summary>
		/// Write-only; SetReferBackData dereferences objFormPay without a null check, so this must
		/// be assigned before Initialize.
		/// </summary>
		public FormPay FormPay
		{
			set
			{
				this.objFormPay = value;
			}
		}
		/// <summary>
		/// 初始化标准退货单付款款
		/// </summary>
		public void Initialize()
		{
		   this.SetReferBackData(objFormPay.CoRetailVouchID);
		}

        private void SetReferBackData(string fchrCoRetailVouchID)
		{
			if(string.IsNullOrEmpty(fchrCoRetailVouchID))
			{
				return;
			}

			// Continues only when the owed total is negative or the receipt type is 退货单. For
			// example, an owed total of 0 on a 正式销售单 stops here.
			if (objFormPay.TotalOweMoney >= 0 && objFormPay.m_sReceiptType != "退货单")
			{
				return;
			}
			StringBuilder SecureSql = new StringBuilder();

			DataTable dtReferBack=null;
			if (dtReferBack == null || dtReferBack.Rows.Count == 0)
			{
				SecureSql.Length = 0;
                SecureSql.Append(" Select GatheringVouchDetail.fbitIsGiftToken,fchrNotesNo,fchrBankAccNo ,");
                SecureSql.Append("fchrBankName,sum(flotMoney) as flotMoney,sum(GatheringVouchDetail.flotOverflowMoney) as flotOverflowMoney,\r\n                            SettleStyle.fbitWXPay,SettleStyle.fbitPaypal,SettleStyle.fbitAllinPayBank,SettleStyle.fbitAllinPayWT,SettleStyle.fintPayType,\r\n                            GatheringVouchDetail.fchrSettleID from GatheringVouchDetail WITH(NOLOCK) \r\n                            INNER JOIN PaymentWrite WITH(NOLOCK) ON GatheringVouchDetail.fchrGatheringVouchID = PaymentWrite.fchrGatheringVouchID \r\n                            INNER JOIN RetailVouch WITH(NOLOCK) ON PaymentWrite.fchrRetailVouchID = RetailVouch.fchrRetailVouchID \r\n                            LEFT JOIN SettleStyle WITH(NOLOCK) ON GatheringVouchDetail.fchrSettleID=SettleStyle.fchrSettleID ");
                // Single quotes in the voucher id are doubled before being embedded in the SQL
                // text.
                SecureSql.AppendFormat(" Where PaymentWrite.fchrRetailVouchID='{0}' ", fchrCoRetailVouchID.Replace("'", "''"));
				SecureSql.Append(" Group by GatheringVouchDetail.fbitIsGiftToken,fchrNotesNo,fchrBankAccNo ,fchrBankName,GatheringVouchDetail.fchrSettleID,fchrSettleCode,SettleStyle.fbitWXPay,SettleStyle.fbitPaypal,SettleStyle.fbitAllinPayBank,SettleStyle.fbitAllinPayWT,SettleStyle.fintPayType ORDER BY fchrSettleCode ");
				dtReferBack = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, SecureSql.ToString()).Tables[0];		
			}

            object obj;
            var pass = true;
            // The default-style fallback runs only when an owing customer is set, every item is
            // being returned, and the first query found no rows.
            if (objFormPay.oweCustomer != null && !string.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID) && objFormPay.IsAllBackItem)
			{
			    if (!string.IsNullOrEmpty(objFormPay.CoRetailVouchID))
			    {
			        if (dtReferBack == null || dtReferBack.Rows.Count == 0)
			        {
			            SecureSql.Length = 0;
                        SecureSql.AppendLine("SELECT fbitGathering FROM OweCustomer WITH(NOLOCK) WHERE fchrOweCustID='" + objFormPay.oweCustomer.OweCustID.Replace("'", "''") + "'");
			            obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, SecureSql.ToString());
			            // pass also feeds the single-row override further down; when it is false,
			            // the default settlement styles come back with every amount at 0.
			            pass = Tools.GetBoolColumnValue(obj);
			            if (!pass)
			            {
			                SecureSql.Length = 0;
			                SecureSql.Append(" Select SettleStyle.fbitIsGiftToken,'' AS fchrNotesNo,'' AS fchrBankAccNo ,");
                            SecureSql.Append("'' AS fchrBankName,0 as flotMoney,0 as flotOverflowMoney , 0 as fbitWXPay,0 as fbitPaypal,0 as fbitAllinPayBank,0 as fbitAllinPayWT, 0 as fintPayType,\r\n                                            SettleStyle.fchrSettleID from SettleStyle WITH(NOLOCK) WHERE fbitDefault = 1");
			                dtReferBack = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, SecureSql.ToString()).Tables[0];		    
			            }
			        }
			    }
			}

            if (dtReferBack == null || dtReferBack.Rows.Count == 0) return;
			referBackTable = dtReferBack.Copy();
			// referBackTable is already filled at this point. With several settlement rows on a
			// partial return, a positive owed total and a type other than 退货单, the grid is left
			// untouched.
			if (dtReferBack.Rows.Count > 1 && !objFormPay.IsAllBackItem && objFormPay.TotalOweMoney > 0 && objFormPay.m_sReceiptType != "退货单")
			{
				return;
			}
			string sSettleID = "";
			double dblMoney = 0;
		    double dblOverflowMoney = 0;

			bool bIsGiftToken = false;
			bool isHasGiftTokenDetailDtl = false;
			#region grid
			//清除收款窗口默认添加的第一条收款记录
			DataTable dt = objFormPay.myGridView.DataSource as DataTable;
			// Clears the grid's bound table, then zeroes flotMoney on any rows still shown.
			dt.Clear();
			for (int i = 0; i < objFormPay.myGridView.Rows.Count; i++)
			{
				objFormPay.myGridView.Rows[i].Cells["flotMoney"].Value = 0d;
			}
			for (int i = 0; i < dtReferBack.Rows.Count; i++)
			{
				dblMoney = Tools.GetDblColumnValue(dtReferBack.Rows[i]["flotMoney"]);
			    dblOverflowMoney = Tools.GetDblColumnValue(dtReferBack.Rows[i]["flotOverflowMoney"]);
                // Settlement totals below zero are skipped and get no grid row.
                if(dblMoney < 0) continue ;
				sSettleID = dtReferBack.Rows[i]["fchrSettleID"].ToString();
				bIsGiftToken = Tools.GetBoolColumnValue(dtReferBack.Rows[i]["fbitIsGiftToken"]);
					
				#region 新增付款方式栏目
				if (!string.IsNullOrEmpty(sSettleID))
				{
					// Gift-token detail rows are added only for a full return (IsAllBack). The
					// sub-detail call is guarded by isHasGiftTokenDetailDtl, which it receives by
					// ref.
					objFormPay.AddSettle(objFormPay.GetSettleIndex(sSettleID));
					
					if (bIsGiftToken && objFormPay.IsAllBack)
					{
						//支付方式明细子表数据行
						objFormPay.AddSettleDetail(sSettleID, objFormPay.GetSettleIndex(sSettleID));
						//支付方式明细子子表数据行
						if (!isHasGiftTokenDetailDtl)
						    objFormPay.AddSettleDetailDetail(ref isHasGiftTokenDetailDtl,objFormPay.GetSettleIndex(sSettleID));
					}
				}
				#endregion

				for (int j = 0; j < objFormPay.myGridView.Rows.Count; j++)
				{
                    if (objFormPay.myGridView.Rows[j].Cells["colSettleID"].Value.ToString() == sSettleID )
                    {
						objFormPay.myGridView.Rows[j].Cells["colBankName"].Value = dtReferBack.Rows[i]["fchrBankName"].ToString();
						objFormPay.myGridView.Rows[j].Cells["colBankCode"].Value = dtReferBack.Rows[i]["fchrBankAccNo"].ToString();
						objFormPay.myGridView.Rows[j].Cells["colBillNo"].Value = dtReferBack.Rows[i]["fchrNotesNo"].ToString();
						// With system parameter ReceiveMethod equal to 2, the amount is negated
						// (50 becomes -50). The overflow amount is negated only for gift tokens.
						if (Tools.GetIntSysPara("ReceiveMethod") == 2)
						{
						    dblMoney = -1 * dblMoney;
						    if (bIsGiftToken)
						        dblOverflowMoney = -1 * dblOverflowMoney;
						}
					    objFormPay.myGridView.Rows[j].Cells["flotMoney"].Value = dblMoney.ToString(SysPara.FormatMoney());
                        if(bIsGiftToken)
                            objFormPay.myGridView.Rows[j].Cells["flotOverflowMoney"].Value = dblOverflowMoney.ToString(SysPara.FormatMoney());
						// The comparison uses the possibly negated amount. With exactly one row,
						// pass true and no owing customer, an amount of 100 against an owed total
						// of -80 sets the cell to -80.
						if (pass && objFormPay.TotalOweMoney != dblMoney && dtReferBack.Rows.Count == 1)
				        {
				            if (objFormPay.oweCustomer == null || string.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID))
				            {
				                //赋值默认使用第一种付款方式，且只有一条付款记录，用欠款金额来替换付款记录中的付款金额
				                objFormPay.myGridView.Rows[j].Cells["flotMoney"].Value = objFormPay.TotalOweMoney;
				            }
				        }
					}
				}
			}

			// Ends the current cell edit and reopens editing before the grid's sum is copied into
			// TotalRealMoney.
			objFormPay.myGridView.EndEdit();
			objFormPay.myGridView.BeginEdit(true);
			objFormPay.TotalRealMoney = objFormPay.myGridView.GetSumMoney();
			#endregion
		}
	}
}
