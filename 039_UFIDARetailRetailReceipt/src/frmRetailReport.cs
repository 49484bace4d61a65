/*
 * Dialog that runs the day-end (日结) settlement over retail and return vouchers. The constructor
 * builds the controls and swaps their texts for resource strings. Init then loads three options
 * from BaseParameterData: the suspended-voucher flag, the unpaid-voucher flag and the record count
 * per summary batch. On OK, ReportInfo shows outstanding suspended and unpaid vouchers, a count of
 * settleable vouchers gates the run, and the user confirms. procDoWithRetailReport then runs in a
 * transaction with the chosen options, after which the same three options are written back to
 * BaseParameterData so the next opening starts from them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Data;
using System.Data.SqlClient;
using System.Text;


namespace UFIDA.Retail.RetailReceipt
{
	/// <summary>
	/// frmRetailReport 的摘要说明。
	/// </summary>
	public class frmRetailReport : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Label lblDesc;
		/// <summary>
		/// Suspended-voucher option; it is sent to procDoWithRetailReport as the third argument and
		/// stored in the A57809D0 parameter row.
		/// </summary>
		private System.Windows.Forms.CheckBox chkSuspend;
		/// <summary>
		/// Unpaid-voucher option; it is sent as the procedure's second argument and stored in the
		/// BBB93BCF parameter row.
		/// </summary>
		private System.Windows.Forms.CheckBox chkNoPay;
		private System.Windows.Forms.Label lblStatus;
        /// <summary>
        /// Records per summary batch, limited by the designer to 1–10000 with a default of 50; it
        /// is sent as the procedure's first argument and stored in the BBC52D43 parameter row.
        /// </summary>
        private System.Windows.Forms.NumericUpDown numMax;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;

		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.Container components = null;

		public frmRetailReport()
		{
			//
			// Windows 窗体设计器支持所必需的
			//
			InitializeComponent();

			// ApplyUIText replaces the designer texts, and Init then overwrites the designer
			// defaults of the two checkboxes and numMax with the stored values.
			ApplyUIText();
			Init();
		}

		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmRetailReport));
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.lblDesc = new System.Windows.Forms.Label();
            this.chkSuspend = new System.Windows.Forms.CheckBox();
            this.chkNoPay = new System.Windows.Forms.CheckBox();
            this.lblStatus = new System.Windows.Forms.Label();
            this.numMax = new System.Windows.Forms.NumericUpDown();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.numMax)).BeginInit();
            this.SuspendLayout();
            // 
            // btnCancel
            // 
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.btnCancel.Location = new System.Drawing.Point(344, 104);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(80, 28);
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.btnOK.Location = new System.Drawing.Point(258, 104);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(80, 28);
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // lblDesc
            // 
            this.lblDesc.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.lblDesc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblDesc.ForeColor = System.Drawing.SystemColors.Desktop;
            this.lblDesc.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.lblDesc.Location = new System.Drawing.Point(8, 8);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(216, 120);
            this.lblDesc.TabIndex = 8;
            this.lblDesc.Text = "说明，日结操作包括以下内容：\n１．汇总当前所有的未日结的零售单据和零售退货单据。\n２．可删除挂起的零售单据。\n３．可删除未收款的零售单据、未退款的退货单据。";
            // 
            // chkSuspend
            // 
            this.chkSuspend.Checked = true;
            this.chkSuspend.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkSuspend.Location = new System.Drawing.Point(240, 8);
            this.chkSuspend.Name = "chkSuspend";
            this.chkSuspend.Size = new System.Drawing.Size(184, 24);
            this.chkSuspend.TabIndex = 9;
            this.chkSuspend.Text = "删除挂起的零售单据";
            // 
            // chkNoPay
            // 
            this.chkNoPay.Checked = true;
            this.chkNoPay.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkNoPay.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.chkNoPay.Location = new System.Drawing.Point(240, 32);
            this.chkNoPay.Name = "chkNoPay";
            this.chkNoPay.Size = new System.Drawing.Size(184, 40);
            this.chkNoPay.TabIndex = 10;
            this.chkNoPay.Text = "删除未收退款的零售单据和退货单据";
            // 
            // lblStatus
            // 
            this.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblStatus.Font = new System.Drawing.Font("宋体", 9F);
            this.lblStatus.Location = new System.Drawing.Point(4, 135);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(432, 18);
            this.lblStatus.TabIndex = 11;
            this.lblStatus.Text = "日结处理尚未开始。";
            this.lblStatus.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // numMax
            // 
            this.numMax.Location = new System.Drawing.Point(272, 72);
            this.numMax.Maximum = new decimal(new int[] {
            10000,
            0,
            0,
            0});
            this.numMax.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numMax.Name = "numMax";
            this.numMax.Size = new System.Drawing.Size(60, 21);
            this.numMax.TabIndex = 12;
            this.numMax.ThousandsSeparator = true;
            this.numMax.Value = new decimal(new int[] {
            50,
            0,
            0,
            0});
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(256, 75);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(16, 16);
            this.label1.TabIndex = 13;
            this.label1.Text = "按";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(336, 75);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(72, 16);
            this.label2.TabIndex = 14;
            this.label2.Text = "条记录汇总";
            // 
            // frmRetailReport
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(440, 157);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.numMax);
            this.Controls.Add(this.lblStatus);
            this.Controls.Add(this.chkNoPay);
            this.Controls.Add(this.chkSuspend);
            this.Controls.Add(this.lblDesc);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmRetailReport";
            this.Padding = new System.Windows.Forms.Padding(4);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "日结处理";
            ((System.ComponentModel.ISupportInitialize)(this.numMax)).EndInit();
            this.ResumeLayout(false);

        }
		#endregion

		#region 打开加载时的初始化
		private void Init()
		{
            // When a row is missing, or a SqlException occurs, the matching control keeps its
            // designer default: both boxes checked and 50 records.
            IDataReader sqlDr = null;

            using (SqlConnection oConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString()))
            {
                try
                {
                    string strSQL = "Select fchrID,fchrValue  FROM BaseParameterData "
                        + "WHERE fchrID IN ('A57809D0-7AA8-49E0-8328-782EAF196302'"
                        + ",'BBB93BCF-670D-44E2-A420-032363038743'"
                        + ",'BBC52D43-71EE-493F-BA8D-3D0E8DDB3603')";
                    sqlDr = SqlAccess.ExecuteReader(oConn, CommandType.Text, strSQL);
                    
                    while (sqlDr.Read())
                    {
                        string fchrID = Tools.GetStringColumnValue(sqlDr["fchrID"]);
                        // IDs may be stored with or without braces; wrapping bare IDs and
                        // upper-casing them lets one case label match every form, so 'bbb93bcf-…'
                        // becomes '{BBB93BCF-…}'.
                        if (!fchrID.StartsWith("{"))
                        {
                            fchrID = "{" + fchrID + "}";
                        }
                        switch (fchrID.ToUpper())
                        {
                            case "{A57809D0-7AA8-49E0-8328-782EAF196302}":
                                //是否带日结挂起单据
                                this.chkSuspend.Checked = Tools.GetBoolColumnValue(sqlDr["fchrValue"]);
                                break;
                            case "{BBB93BCF-670D-44E2-A420-032363038743}":
                                //是否带日结未支付单据
                                this.chkNoPay.Checked = Tools.GetBoolColumnValue(sqlDr["fchrValue"]);
                                break;
                            case "{BBC52D43-71EE-493F-BA8D-3D0E8DDB3603}":
                                //日结单笔上限
                                this.numMax.Value = (decimal)Tools.GetIntColumnValue(sqlDr["fchrValue"]);
                                break;
                            default:
                                break;
                        }
                    }
                    sqlDr.Close();
                }
                catch (SqlException)
                {
                }
                finally
                {
                    // Closes the reader only when the loop was left before the explicit Close; the
                    // using block then disposes the connection.
                    if (sqlDr != null &&  !sqlDr.IsClosed)
                        sqlDr.Close();
                }
            }
		}
		#endregion

		#region 确定按钮的处理
		private void btnOK_Click(object sender, System.EventArgs e)
		{
			
			string strSelect = "";
			string strUpdate = "0";
			string strDelete = "0";
			int m_intCountSure = 0;
			using (SqlConnection oConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString()))
			{
				Application.DoEvents();
				// The connection is opened here because the count, the transaction and the
				// parameter updates below all reuse it.
				SqlAccess.Open(oConn);
				// A SqlException from ReportInfo or from the count is swallowed; m_intCountSure
				// then stays 0, but the zero check is skipped, so flow continues to the
				// confirmation prompt.
				try
				{
				
					//显示日结明细，如果日结结果零，提示
					ReportInfo();

					//显示收多少张日结单
					strSelect =
						" SELECT Count(*) AS flotNumber FROM RetailVouch "
						+ "WHERE IsNull(fbitExport,0)=0 "
						+ "AND NOT RetailVouch.fchrGatheringVouchID IS NULL "
						+ "AND RetailVouch.fchrRetailReportID  IS NULL ";
					// Counts vouchers that are not yet exported, already carry a gathering voucher
					// and are not yet in a day-end report; a zero count stops the run with a
					// warning before any prompt.
					object ovaCount = SqlAccess.ExecuteScalar
						(oConn, CommandType.Text, strSelect);
					if (ovaCount != null)
						m_intCountSure = Tools.GetIntColumnValue(ovaCount);

					if (m_intCountSure==0)
					{
						RetailMessageBox.ShowWarning(
					UFIDA_Retail_RetailReceipt.RES_STR_INFO_0132);
						return;
					}
				}
				catch (SqlException)
				{
				}
						
				//提示确认是否要日结处理，如果确定则进行日结
				if(RetailMessageBox.ShowQuestion(
					UFIDA_Retail_RetailReceipt.RES_STR_INFO_0133) 
					== DialogResult.No)
				{
					return;
				}

				// The procedure runs inside a transaction so that a failure rolls back all its
				// changes; the wait cursor and the disabled buttons block a second click while it
				// runs.
				IDbTransaction objTransaction = SqlAccess.BeginTransaction(oConn);
				Cursor objCursor = Cursor.Current;
				Cursor.Current= Cursors.WaitCursor;
				this.btnOK.Enabled = false;
				this.btnCancel.Enabled = false;

				try
				{
					this.lblStatus.Text = "日结处理开始……";
					this.lblStatus.Refresh();

					if (this.chkSuspend.Checked) 
					{
						strUpdate = "1";
					}
					if (this.chkNoPay.Checked)
					{
						strDelete = "1";
					}
					// Arguments are ordered batch size, unpaid flag, suspended flag; with 50
					// records, both boxes checked gives 'EXEC procDoWithRetailReport 50, 1, 1' and
					// only chkSuspend checked gives '50, 0, 1'.
					strSelect = string.Format(
						"EXEC procDoWithRetailReport {0}, {1}, {2}"
						, this.numMax.Value, strDelete, strUpdate);
					SqlAccess.ExecuteNonQuery(
						objTransaction, CommandType.Text, strSelect);
					objTransaction.Commit();

					this.lblStatus.Text = "日结处理结束！";
					this.lblStatus.Refresh();
					RetailMessageBox.ShowInformation(this,
						UFIDA_Retail_RetailReceipt.RES_STR_INFO_0134);
										
				}
				catch(System.Exception exp)
				{	
					//错误后的恢复
					objTransaction.Rollback();
					this.lblStatus.Text = "日结处理错误终止。";
					this.lblStatus.Refresh();
                    RetailMessageBox.ShowExclamation(this,
						UFIDA_Retail_RetailReceipt.RES_STR_INFO_0135 + exp.Message);
					// Only OK is re-enabled after a failure so the user can retry; after success
					// OK stays disabled, and in both cases Cancel is re-enabled at the end.
					this.btnOK.Enabled = true;
				}	
				
				//更新注册表中的参数
				strSelect = string.Format(
					" UPDATE BaseParameterData SET fchrValue={0} "
					+ "WHERE fchrID= 'A57809D0-7AA8-49E0-8328-782EAF196302'", strUpdate);
				// These writes run on the plain connection after the transaction has ended,
				// whether it committed or rolled back, so the chosen options persist even after a
				// failed run; a run declined at the prompt or stopped by a zero count returns
				// earlier and saves nothing.
				SqlAccess.ExecuteNonQuery(oConn, CommandType.Text, strSelect);				
				strSelect = string.Format(
					" UPDATE BaseParameterData SET fchrValue={0} "
					+ "WHERE fchrID= 'BBB93BCF-670D-44E2-A420-032363038743'", strDelete);
				SqlAccess.ExecuteNonQuery(oConn, CommandType.Text, strSelect);	
				strSelect = string.Format(
					" UPDATE BaseParameterData SET fchrValue={0} "
					+ "WHERE fchrID= 'BBC52D43-71EE-493F-BA8D-3D0E8DDB3603'", this.numMax.Value);
				SqlAccess.ExecuteNonQuery(oConn, CommandType.Text, strSelect);	
				
				Cursor.Current = objCursor;
				this.btnCancel.Enabled = true;
										
			}//using
				
		}
		#endregion

		#region 确认是否有收款
		/// <summary>
		/// 确认是否有收款，如果不选日结挂起或者未收款
		/// </summary>
		/// <returns>true,继续日结处理；false,退出日结处理</returns>
		private bool SuspendNoPay()
		{
			// Runs one query that returns two counts: unpaid vouchers (no gathering voucher,
			// fbitNegative other than 2) and suspended vouchers (fbitNegative = 2). The question
			// shown depends on which selected options have a non-zero count, and with neither box
			// checked it returns true without querying.
			bool bSusp = chkSuspend.Checked;
			bool bNopay = chkNoPay.Checked;
			bool bRetval = true;
			if (bNopay||bSusp)
			{
				string m_strSqlSusp = "select count(*) from RetailVouch "+
					"where fchrGatheringVouchID is null AND  fbitNegative<>2;"+
					" select count(*) from RetailVouch "+
					"where fbitNegative=2;";
				StringBuilder strMessage=new StringBuilder();
				DataSet dataSet=SqlAccess.ExecuteDataset(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text,m_strSqlSusp );
				int intNoPay = Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0][0]);
				int intSusp = Tools.GetIntColumnValue(dataSet.Tables[1].Rows[0][0]);
				// bSusp!=false is just bSusp, so this branch handles both options selected; the
				// next two branches each cover exactly one.
				if (bNopay&&bSusp!=false)
				{
					if (intSusp>0 && intNoPay>0)
					{
						if(RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0136) 
							== DialogResult.No)
            			{
							bRetval=false;}
					}

					else if (intSusp>0 &&intNoPay==0)
					{
						if (RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0137)
							== DialogResult.No)
						{
							bRetval=true;
						}
					}
					else if (intSusp== 0&& intNoPay>0)
					{
						if(RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0138) 
							== DialogResult.No)
						{
							bRetval=false;
						}
					}
				}//if
				else if (bNopay && !bSusp)
				{
					// The count is tested first, so with no unpaid vouchers no question is asked
					// and the result stays true.
					if (intNoPay>0&& RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0138) 
						== DialogResult.No)
					{
						bRetval=false;
					}
				}//else
				else if (!bNopay)
				{
					if (bSusp &&intSusp >0&& RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0137) 
						== DialogResult.No)
					{
						bRetval=false;
					}
				}				
			}		
			return bRetval;
		}
		#endregion

        #region 显示日结信息
        /// <summary>
        /// Runs one single-row query of sums and counts by voucher state, then lists suspended
        /// vouchers, unpaid sales and unrefunded returns, each with its count and an amount in the
        /// system money format, skipping any state whose count is zero.
        /// </summary>
        private void ReportInfo()
        {
            StringBuilder sB = new StringBuilder();
            sB.Append(" select");
            sB.Append(" (select sum(flotMoney) from RetailVouchDetail WHERE fchrRetailVouchID ");
            sB.Append(" IN(select fchrRetailVouchID from RetailVouch where fbitNegative =2)) ");
            sB.Append(" as flotSuspendMoney,");
            sB.Append(" (select count(*) from RetailVouch where  fbitNegative = 2) ");
            sB.Append(" as fintSuspendNum,");
            sB.Append(" (select sum(flotMoney) from RetailVouchDetail WHERE fchrRetailVouchID ");
            sB.Append(" IN(select fchrRetailVouchID from RetailVouch where fchrRetailReportID");
            sB.Append(" is null AND fbitNegative = 0  AND fchrGatheringVouchID is not null))");
            sB.Append(" as flotPayMoney,");
            sB.Append(" (select count(*) from RetailVouch where fchrRetailReportID is null");
            sB.Append(" AND fbitNegative = 0 "); 
            sB.Append("  AND fchrGatheringVouchID is not null)as flotPayNum,");
            sB.Append(" (select sum(flotMoney) from RetailVouchDetail WHERE fchrRetailVouchID ");
            sB.Append("  IN(select fchrRetailVouchID from RetailVouch where fchrRetailReportID ");
            sB.Append(" is null AND fchrCode='LS' AND fchrCode='TH'  ");
            sB.Append(" AND fbitNegative = 0  AND fchrGatheringVouchID is  null))");
            sB.Append("as flotNoPayMoney,");
            sB.Append(" (select count(*) from RetailVouch where fchrRetailReportID is null");
            sB.Append(" AND fchrCode='LS' AND fchrCode='TH' AND fbitNegative = 0 ");
            sB.Append(" AND fchrGatheringVouchID is  null) as flotNoPayNum,");
            sB.Append(" (select sum(flotMoney) from RetailVouchDetail WHERE fchrRetailVouchID ");
            sB.Append(" IN( select fchrRetailVouchID from RetailVouch where fchrRetailReportID");
            sB.Append(" is null AND fbitNegative = 1 AND fchrGatheringVouchID is not null))");
            sB.Append(" as flotBackPayMoney, ");
            sB.Append(" (select count(*) from RetailVouch where fchrRetailReportID is null");
            sB.Append(" AND fbitNegative = 1 AND "); 
            sB.Append("  fchrGatheringVouchID is not null) as flotBackPayNum,");
            sB.Append(" (select sum(flotMoney) from RetailVouchDetail WHERE fchrRetailVouchID ");
            sB.Append(" IN(select fchrRetailVouchID from RetailVouch where fchrRetailReportID");
            sB.Append(" is null AND fchrCode='LS' AND fchrCode='TH' ");
            sB.Append(" AND fbitNegative = 1 AND fchrGatheringVouchID is null)) as flotBackNoPayMoney, ");
            sB.Append(" (select count(*) from RetailVouch where fchrRetailReportID is null");
            sB.Append(" AND fbitNegative = 1 AND fchrCode='LS' AND fchrCode='TH'");
            sB.Append("  AND fchrGatheringVouchID is  null) as flotBackNoPayNum");  
            DataSet dataSet=SqlAccess.ExecuteDataset
                (SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, sB.ToString());
            StringBuilder sBTemp = new StringBuilder();
            double dblTemp = Tools.GetDblColumnValue(dataSet.Tables[0].Rows[0]["flotSuspendMoney"]);
            int temp = Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0]["fintSuspendNum"]);
            if (temp != 0)
			{
                sBTemp.AppendFormat("已挂起的零售单：张数{0}，金额{1}。\n",
                    temp.ToString(), dblTemp.ToString(SysPara.FormatMoney()));
			}
            dblTemp = Tools.GetDblColumnValue(dataSet.Tables[0].Rows[0]["flotNoPayMoney"]);
            temp = Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0]["flotNoPayNum"]);
			if (temp!=0)
			{
                sBTemp.AppendFormat("未收款的零售单：张数{0}，金额{1}。\n",
                    temp.ToString(), dblTemp.ToString(SysPara.FormatMoney()));
			}
            dblTemp = Tools.GetDblColumnValue(dataSet.Tables[0].Rows[0]["flotBackNoPayMoney"]);
            temp = Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0]["flotBackNoPayNum"]);
			if (temp!=0)
			{
                sBTemp.AppendFormat("未退款的退货单：张数{0}，金额{1}。\n",
                    temp.ToString(), dblTemp.ToString(SysPara.FormatMoney()));
			}
            // The message box appears only when the three listed counts add up to a non-zero
            // total; 3 suspended vouchers and nothing else, for example, gives a single line, and
            // all zeros shows nothing before btnOK_Click goes on to its own count check.
            temp = Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0]["fintSuspendNum"]) 
                + Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0]["flotNoPayNum"])
                + Tools.GetIntColumnValue(dataSet.Tables[0].Rows[0]["flotBackNoPayNum"]);
            if (!temp.Equals(0))
            {
                RetailMessageBox.ShowInformation(sBTemp.ToString());
            }
        }
        #endregion

		#region 取消按钮的处理
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			this.Close();
		}
		#endregion

		/// <summary>
		/// 各标签显示的文本（界面语言）
		/// </summary>
		private void ApplyUIText()
		{
			// Replaces each designer-assigned text, including the status line and the form
			// caption, with its resource string; the status texts set during a run in btnOK_Click
			// remain literal strings.
			this.btnCancel.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_btnCancel_Text;
			this.btnOK.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_btnOK_Text;
			this.lblDesc.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_lblDesc_Text;
			this.chkSuspend.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_chkSuspend_Text;
			this.chkNoPay.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_chkNoPay_Text;
			this.lblStatus.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_lblStatus_Text;
			this.label1.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_label1_Text;
			this.label2.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_label2_Text;
			this.Text = 
				UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRetailReport_Text;
		}
	}
}
