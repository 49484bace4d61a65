/*
 * Event handlers driven by XML elements whose attributes name form controls, SQL templates and
 * resource messages. Each handler finds controls on srcForm with FindControl, reads their values
 * through HandleEventHelper.GetControlValues, runs text SQL through SqlAccess on the SysConn
 * connection string, and then either shows a message box or writes a control property with
 * SetControlProperty. The bool Check methods return true after each warning or error they show,
 * and on some early stops. The other methods act only by side effect: they fill a work table and
 * refresh the list grid, set control values, run a statement, or cancel a validation event. SQL
 * values taken from controls pass through EscapeSqlLiteral before they are placed inside quoted
 * literals.
 */
using System;
using System.Collections;
using System.Text.RegularExpressions;
using System.Xml;
using System.Reflection;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Windows.Forms;

using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;

namespace UFIDA.Retail.Components
{
    public partial class HandleEvent
    {
        /// <summary>
        /// Rebuilds CheckSetoutItemList from viewItemStocks using the conditions the user picks,
        /// removes items that are still in unchecked CheckSetout documents, and then reloads the
        /// current page of the list grid. InitFormClass.ListGrid must be an ExPageGrid, because the
        /// cast below throws for any other type. The three statements run in a fixed order:
        /// truncate, then insert, then delete. If that order changed, the table would keep rows
        /// from earlier runs or keep items the delete step should remove.
        /// </summary>
        public void ItemStocksMapped(XmlElement el, Control src)
        {
            string sql = "";
            string strReturn = "";
            string strXml = "";
            string strFilter = "";
            string strGroupField = "";
            string strPageIndex = "";
            int nTemp = 0;
            int i = 0;

            DataTable dt = new DataTable();
            SqlConnection oConn = null;
            XmlNodeList xnLeaf = null;
            XmlDocument doc = new XmlDocument();
            DataSet ds = new DataSet();

            System.Type dtType = this.InitFormClass.ListGrid.GetType();

            // This one connection object is passed to all three SqlAccess statements below.
            // SqlAccess decides how it is opened and closed.
            oConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());

            //Is DirectCheck OrBrowseCheck
            ExUltraGrid dg = ((ExPageGrid) InitFormClass.ListGrid).DataGrid;
            // The as-cast gives null when the grid is not bound to a DataSet. In that case the
            // else branch still asks for a filter and a confirmation.
            DataSet dsAdd = dg.DataSource as DataSet;
            if (dsAdd != null)
            {
                // When the DataSet has no detail table, neither branch runs. strFilter then stays
                // empty, and the unfiltered insert runs without any prompt.
                if (dsAdd.Tables.Contains(ApplicationConstraints.DetailTableName))
                {
                    // Mapping is allowed only while the detail table is empty. If it already has
                    // rows, the user gets a warning and nothing is changed.
                    if (dsAdd.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0011);
                        return;
                    }
                    else
                    {
                        // SelectqueryBackReceipt fills strFilter and strReturn by reference. Any
                        // result other than "OK" ends the handler before the work table is
                        // touched. A No answer to the confirmation that follows also ends it.
                        SelectqueryBackReceipt(el, src, ref strFilter, ref strReturn);
                        if (strReturn != "OK")
                        {
                            return;
                        }
                        if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0012) == DialogResult.No)
                        {
                            return;
                        }
                    }
                }
            }
            else
            {
                SelectqueryBackReceipt(el, src, ref strFilter, ref strReturn);
                if (strReturn != "OK")
                {
                    return;
                }
                if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0012) == DialogResult.No)
                {
                    return;
                }
            }


            // strFilter is parsed as XML with a Where root. The Value attribute of each Condition
            // child is raw SQL predicate text. These predicates are joined with AND after WHERE.
            // For example, two conditions "a=1" and "b=2" give "WHERE a=1 AND b=2".
            if (strFilter!="")
            {
                doc.LoadXml(strFilter);
                xnLeaf = doc.SelectNodes("Where/Condition");
                if (xnLeaf.Count > 0)
                {
                    sql = @"
                Insert Into CheckSetoutItemList (
            fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6
                         , fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate
                    )
               SELECT distinct
            fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6
                         , fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate
                      FROM viewItemStocks
                      WHERE   ";
                    nTemp = xnLeaf.Count;
                    for (i = 0; i < nTemp; i++)
                    {
                        XmlNode element = xnLeaf[i];
                        strGroupField = Tools.GetStringAttribute((XmlElement) element, "Value");
                        // Only conditions before the last one get a trailing " AND ", so the
                        // statement never ends with a dangling operator.
                        if (i < nTemp - 1)
                        {
                            sql = sql + strGroupField + " AND ";
                        }
                        else
                        {
                            sql += strGroupField;
                        }
                    }
                }
                else
                {
                    // The filter parsed, but it has no Condition nodes, so every distinct stock
                    // row is copied with no WHERE clause.
                    sql = @"
                Insert Into CheckSetoutItemList (
            fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6
                         , fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate
                    )
               SELECT distinct
            fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6
                         , fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate
		                FROM viewItemStocks";
                }
            }
            else
            {
                sql = @"
                Insert Into CheckSetoutItemList (
            fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6
                         , fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate
                    )
               SELECT distinct
            fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6
                         , fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate
                      FROM viewItemStocks";
            }

            // The table is emptied first, so after the insert it holds only the rows from this
            // run. The return value is overwritten straight away, and only the final delete count
            // is checked.
            nTemp = SqlAccess.ExecuteNonQuery(oConn, CommandType.Text, "TRUNCATE TABLE CheckSetoutItemList");
            nTemp = SqlAccess.ExecuteNonQuery(oConn, CommandType.Text, sql);
            // This deletes any item that appears in a CheckSetout detail whose header has
            // fbitCheck equal to 0 or NULL, because ISNULL maps NULL to 0. nTemp receives the
            // number of deleted rows, and any positive count shows a warning. The grid is still
            // refreshed afterwards.
            nTemp = SqlAccess.ExecuteNonQuery(oConn, CommandType.Text, "DELETE FROM CheckSetoutItemList WHERE  fchrItemID IN (SELECT DISTINCT fchrItemID FROM CheckSetout,CheckSetoutDetail WHERE CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID AND ISNULL(CheckSetout.fbitCheck,0)=0)");
            if (nTemp > 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0013);
            }


            // The grid's CurrentPage is read through reflection and converted to text. A value of
            // "0" is sent as page 1, and any other value is passed on unchanged.
            strPageIndex = dtType.InvokeMember("CurrentPage", System.Reflection.BindingFlags.GetProperty, null, InitFormClass.ListGrid, null).ToString();
            // This request asks for 20 rows per page from the CheckInventory template, with the
            // single node ftinItemModel set to 1 and a parent condition that is always true.
            strXml = "<Data ParentCondition=' 1=1 ' PageSize=\"20\"  PageIndex=\"" + (strPageIndex == "0" || strPageIndex == "0" ? "1" : strPageIndex) + "\" TemplateName='CheckInventory' ><Where><Node Name='ftinItemModel' Value=\"1\"/></Where></Data>";
            doc.LoadXml(strXml);
            SQLSource oClass = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            // GetReferData fills ds. strReturn is reused here as its out result and is not checked
            // afterwards.
            oClass.GetReferData(doc.DocumentElement.OuterXml, ds, out strReturn);
            dt = ds.Tables[ApplicationConstraints.DetailTableName];


            // DataSource is set first and DataBind is called second, both through reflection, so
            // the grid binds to the freshly loaded DataSet.
            dtType.InvokeMember("DataSource", System.Reflection.BindingFlags.SetProperty, null, InitFormClass.ListGrid, new object[] { ds });
            dtType.InvokeMember("DataBind", System.Reflection.BindingFlags.InvokeMethod, null, InitFormClass.ListGrid, null);
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a '...' SQL literal or a
        /// DataTable.Select string literal. For example, ab'c becomes ab''c. A null input is
        /// returned as null.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Checks the promotion (type 0) lines on the detail grid. Each promotion must still be in
        /// use, and every team of a bundle must be sold in the same multiple of its required
        /// quantity. The method returns true when DGrid is null and after each warning. It returns
        /// false when there are no usable rows, when no row carries a type 0 promotion, or when
        /// every promotion passes.
        /// </summary>
        private bool CheckBackPromotion(XmlElement el, Control src)
        {
            string sql = "";
            string strPromotionID = "";
            SqlConnection oConn = null;
            string str3 = "";
            DataSet ds = null;
            DataTable dt = null;
            IDataReader odr = null;
            IDataReader odrDetail = null;
            IDataReader odrPromotion = null;
            string strItemID = "";
            double dTeamTemp = 0;
            double dTeamTempPre = 0;
            DataRow OneRow = null;
            bool bFirst = false;
            Hashtable htSale = new Hashtable();
            htSale.Clear();
            Hashtable htBack = new Hashtable();
            htBack.Clear();
            Hashtable htPromotion = new Hashtable();
            htPromotion.Clear();

            DataTable dtPromotion = new DataTable("PromotionID");

            if (this.InitFormClass.DGrid == null)
                return true;
            // Empty grid rows are filtered out before the copy, so they do not count toward the
            // row checks below.
            FilterEmptyRows(this.InitFormClass.DGrid);
            ds = (DataSet) this.InitFormClass.DGrid.DataSource;
            // The work is done on a copy, so the Select calls and reads below never touch the
            // bound grid data.
            dt = ds.Tables[ApplicationConstraints.DetailTableName].Copy();
            if (dt.Rows.Count < 1)
                return false;
            else if(dt.Rows.Count == 1 && HasEmptyRow(InitFormClass.DGrid, dt))
                return false;

            string retailDetailId = dt.Rows[0]["fchrcoretaildetailid"].ToString();
            // Only rows that have a non-empty promotion ID and a promotion type of 0 are checked.
            DataRow[] uploadRows = dt.Select("fchrPromotionID <>'' and ftinPromotionType = 0");

            if (uploadRows.Length == 0)
                return false;

            dtPromotion.Columns.Add("fchrPromotionID", typeof(string));

            // htPromotion removes duplicate promotion IDs. dtPromotion keeps each ID once, in the
            // order it is first met. For example, rows P1, P2, P1 give P1 and P2.
            htPromotion.Clear();
            for (int ii = 0; ii < uploadRows.Length; ii++)
            {
                strPromotionID = uploadRows[ii]["fchrPromotionID"].ToString();
                if (!htPromotion.Contains(strPromotionID))
                {
                    htPromotion.Add(strPromotionID, "1");

                    DataRow drNew = dtPromotion.NewRow();
                    drNew["fchrPromotionID"] = strPromotionID;
                    dtPromotion.Rows.Add(drNew);
                }
            }

            // Each distinct promotion must exist in Promotion with fbitNoUsed equal to '0'. The
            // first one that does not exist stops the check with a warning. The connection created
            // in the last pass is the one the queries in the next loop use.
            for (int i = 0; i < dtPromotion.Rows.Count; i++)
            {
                oConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                sql =
                    string.Format(
                        "SELECT fchrPromotionID FROM  Promotion WHERE fbitNoUsed='0' AND fchrPromotionID='{0}'",
                        EscapeSqlLiteral(dtPromotion.Rows[i]["fchrPromotionID"].ToString()));
                try
                {
                    odrPromotion = SqlAccess.ExecuteReader(oConn, CommandType.Text, sql);
                    if (!(odrPromotion.Read()))
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0014);
                        return true;
                    }
                }
                catch (SqlException)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0015);
                    return true;
                }
                finally
                {
                    if (odrPromotion != null && !odrPromotion.IsClosed)
                        odrPromotion.Close();
                }

            }

            for (int iNO = 0; iNO < dtPromotion.Rows.Count; iNO++)
            {
                // htSale is rebuilt for each promotion. It maps fchrItemId1 to the total quantity
                // of that item on the promotion's lines. For example, item A on two lines with 2
                // and 3 gives A = 5.
                htSale.Clear();
                strPromotionID =
                    Tools.GetStringColumnValue(dtPromotion.Rows[iNO]["fchrPromotionID"]);

                DataRow[] drs = dt.Select("fchrPromotionID='" + EscapeSqlLiteral(strPromotionID) + "'");
                for (int jj = 0; jj < drs.Length;jj++)
                {
                    OneRow = drs[jj];
                    strItemID = OneRow["fchrItemId1"].ToString();
                    if (htSale.Contains(strItemID))
                    {
                        htSale[strItemID] = Tools.GetDblColumnValue(htSale[strItemID]) + Tools.GetDblColumnValue(drs[jj]["flotQuantity"]);
                    }
                    else
                        htSale.Add(strItemID, OneRow["flotquantity"]);
                }


                //取出该优惠的搭售内容
                sql = string.Format(
                    "SELECT distinct fintTeamNum,fchrItemID,fintQuantity,flotPrice,flotRealPrice,ftinOrder FROM  PromotionDetail WHERE fchrPromotionID ='{0}'",
                    EscapeSqlLiteral(strPromotionID));
                // For every bundle detail row whose item was sold, the item's sold total is added
                // to its team's total in htBack. For example, team 1 holding A (5) and B (1) gives
                // team 1 = 6. A team whose items were not sold at all gets no entry.
                try
                {
                    htBack.Clear();
                    odr = SqlAccess.ExecuteReader(oConn, CommandType.Text, sql);
                    if ((odr.Read()))
                    {
                        do
                        {
                            strItemID = odr["fchrItemID"].ToString();
                            // Detail items that are missing from htSale are skipped. That absence
                            // is what later produces the missing-team warning.
                            if (htSale[strItemID] != null && htSale[strItemID] !=DBNull.Value)
                            {
                                if (htBack.Contains(odr["fintTeamNum"].ToString()))
                                {
                                    htBack[odr["fintTeamNum"].ToString()] =
                                        Tools.GetDblColumnValue(htBack[odr["fintTeamNum"].ToString()].ToString()) +
                                        Tools.GetDblColumnValue(htSale[strItemID].ToString());
                                }
                                else if (htSale.Contains(strItemID))
                                {
                                    htBack.Add(odr["fintTeamNum"].ToString(),
                                               Tools.GetDblColumnValue(htSale[strItemID].ToString()));
                                }
                                else
                                {
                                    htBack.Add(odr["fintTeamNum"].ToString(), 0);
                                }
                            }
                        } while ((odr.Read()));
                    }
                }
                catch (SqlException sqlexc)
                {
                    Logger.WriteLine(sqlexc.Message);
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0016);
                    return true;
                }
                finally
                {
                    if (odr != null && !odr.IsClosed)
                        odr.Close();

                }

                //取出该优惠每个分组搭售数量
                sql =
                    string.Format(
                        "SELECT distinct fintTeamNum,fintQuantity,fchrPromotionCode FROM  PromotionDetail,Promotion WHERE PromotionDetail.fchrPromotionID =Promotion.fchrPromotionID AND PromotionDetail.fchrPromotionID ='{0}'",
                        EscapeSqlLiteral(strPromotionID));
                // Each team's sold total is divided by its required fintQuantity, and every team
                // must give the same ratio. For example, team 1 needs 2 and sold 6, giving 3. Team
                // 2 needs 1 and sold 3, also giving 3, so the check passes. If team 2 had sold 2
                // instead, the ratio would be 2 and the check would warn. A team with no htBack
                // entry also warns.
                try
                {
                    odrDetail = SqlAccess.ExecuteReader(oConn, CommandType.Text, sql);
                    if ((odrDetail.Read()))
                    {
                        dTeamTemp = 0;
                        bFirst = false;
                        dTeamTempPre = 0;
                        do
                        {
                            // This first branch runs again for every row while the ratio stays 0.
                            // bFirst makes those later passes compare the new ratio with the
                            // previous one.
                            if (dTeamTemp == 0)
                            {
                                if (!htBack.Contains(odrDetail["fintTeamNum"].ToString()))
                                {
                                    str3 = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0017,
                                                         odrDetail["fchrPromotionCode"].ToString());
                                    RetailMessageBox.ShowExclamation(str3);
                                    return true;
                                }
                                dTeamTemp = Tools.GetDblColumnValue(
                                    (Tools.GetDblColumnValue(
                                        htBack[odrDetail["fintTeamNum"].ToString()].ToString()) /
                                     Tools.GetDblColumnValue(odrDetail["fintQuantity"].ToString())));
                                // The ratios are compared as doubles with exact equality, so the
                                // quantities must divide to exactly the same value.
                                if (bFirst)
                                {
                                    if (dTeamTemp != dTeamTempPre)
                                    {
                                        str3 = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0017,
                                                             odrDetail["fchrPromotionCode"].ToString());
                                        RetailMessageBox.ShowExclamation(str3);
                                        return true;
                                    }
                                }
                                bFirst = true;
                                dTeamTempPre = dTeamTemp;
                            }
                            else
                            {
                                if (!htBack.Contains(odrDetail["fintTeamNum"].ToString()))
                                {
                                    str3 = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0017,
                                                         odrDetail["fchrPromotionCode"].ToString());
                                    RetailMessageBox.ShowExclamation(str3);
                                    return true;
                                }
                                // Once a non-zero ratio has been set, each later team's ratio is
                                // compared directly against it.
                                if (dTeamTemp !=
                                    Tools.GetDblColumnValue(
                                        (Tools.GetDblColumnValue(
                                            htBack[odrDetail["fintTeamNum"].ToString()].ToString()) /
                                         Tools.GetDblColumnValue(odrDetail["fintQuantity"].ToString()))))
                                {
                                    str3 = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0017,
                                                         odrDetail["fchrPromotionCode"].ToString());
                                    RetailMessageBox.ShowExclamation(str3);
                                    return true;
                                }
                            }
                        } while ((odrDetail.Read()));
                    }
                }
                catch (SqlException sqlexc)
                {
                    Logger.WriteLine(sqlexc.Message);
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0016);
                    return true;
                }
                finally
                {
                    if (odrDetail != null && !odrDetail.IsClosed)
                        odrDetail.Close();
                }
            }

            return false;
        }

        /// <summary>
        /// Limits the quantity on a return line to what is still returnable on the original retail
        /// line. The remaining amount is the original quantity divided by its denomination, minus
        /// the same quotient summed over the negative vouchers that point to that line. When no
        /// original detail ID is found on the form, no check is made and the method returns false.
        /// </summary>
        private bool CheckBackQuantity(XmlElement el, Control src)
        {
            IDataReader odr = null;

            string strRetailVouchDetailIDType = el.GetAttribute("RetailVouchDetailIDType");
            string strRetailVouchDetailID = el.GetAttribute("RetailVouchDetailID");
            string strDenoQuantityType = el.GetAttribute("DenoQuantityType");
            string strDenoQuantity = el.GetAttribute("DenoQuantity");
            string strQuantityType = el.GetAttribute("QuantityType");
            string strQuantity = el.GetAttribute("Quantity");

            double dtemp_QuentityBack = 0;

            string sretailDetailID = "";
            Control tempControl = null;
            string str3 = "";
            string sRQuantity = "0";
            string sRefQuantity = "0";
            string sPromotionID = "";
            double nApp_AllowQuantity = 0;
            SqlConnection dbConnection = null;

            tempControl = FindControl(strRetailVouchDetailID, this.srcForm);
            sretailDetailID = Tools.GetStringColumnValue(HandleEventHelper.GetControlValues(tempControl, strRetailVouchDetailIDType));
            if (sretailDetailID != "")
            {
                //空码提取
                tempControl = FindControl(strDenoQuantity, this.srcForm);
                Tools.GetDblColumnValue(
                        HandleEventHelper.GetControlValues(tempControl, strDenoQuantityType));

                tempControl = FindControl(strQuantity, this.srcForm);
                dtemp_QuentityBack = Tools.GetDblColumnValue(HandleEventHelper.GetControlValues(tempControl, strQuantityType));

                try
                {
                    //冲红退回
                    str3 =
                        string.Format(
                            "SELECT Sum(RetailVouchDetail.flotQuantity / RetailVouchDetail.flotDenoQuantity) AS Value from RetailVouchDetail, RetailVouch Where RetailVouchDetail.fchrRetailVouchID =RetailVouch.fchrRetailVouchID And RetailVouch.fbitNegative='1' And fchrCoRetailDetailID='{0}'",
                            EscapeSqlLiteral(sretailDetailID));
                    dbConnection = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                    odr = SqlAccess.ExecuteReader(dbConnection, CommandType.Text, str3);
                    if ((odr.Read()))
                    {
                        sRefQuantity = Tools.GetStringColumnValue(odr["Value"]);
                    }
                }
                catch (SqlException)
                {

                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0018);
                    return true;
                }
                finally
                {
                    if (odr != null && !odr.IsClosed)
                        odr.Close();

                }

                try
                {
                    //原码
                    str3 =
                        string.Format(
                            "SELECT flotQuantity / flotDenoQuantity AS Value,fchrPromotionID from RetailVouchDetail Where  fchrRetailVouchDetailId='{0}'",
                            EscapeSqlLiteral(sretailDetailID));
                    dbConnection = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                    odr = SqlAccess.ExecuteReader(dbConnection, CommandType.Text, str3);
                    if ((odr.Read()))
                    {
                        sRQuantity = Tools.GetStringColumnValue(odr["Value"]);
                        sPromotionID = Tools.GetStringColumnValue(odr["fchrPromotionID"]);
                    }
                }
                catch (SqlException)
                {

                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0018);
                    return true;
                }
                finally
                {
                    if (odr != null && !odr.IsClosed)
                        odr.Close();

                }

                // An empty value, from no row or a NULL result, is treated as 0 so the subtraction
                // below always has numbers to work with.
                if (sRQuantity == "")
                    sRQuantity = "0";
                if (sRefQuantity == "")
                    sRefQuantity = "0";

                // For example, if 10 units were sold and 4 have already been returned, the allowed
                // quantity is 6.
                nApp_AllowQuantity = Tools.GetDblColumnValue(sRQuantity) - Tools.GetDblColumnValue(sRefQuantity);

                // Both sides are formatted with SysPara.FormatQuantity and parsed back, so they
                // are compared at the same precision.
                nApp_AllowQuantity = Tools.GetDblColumnValue(nApp_AllowQuantity.ToString(SysPara.FormatQuantity()));
                // When nothing remains to return (0 or less), neither comparison runs and the
                // method returns false.
                if (nApp_AllowQuantity > 0)
                {
                    dtemp_QuentityBack = Tools.GetDblColumnValue(dtemp_QuentityBack.ToString(SysPara.FormatQuantity()));
                    // A promotion line must be returned in full. With 6 allowed, entering 5 warns
                    // here. A line without a promotion only warns when the entered quantity goes
                    // over the limit, so 5 passes and 7 warns, because 7 minus 6 is greater than
                    // 5e-13.
                    if (sPromotionID != "" && Math.Abs(dtemp_QuentityBack - nApp_AllowQuantity) > 5e-16)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0019);
                        return true;
                    }
                    else if (dtemp_QuentityBack - nApp_AllowQuantity > 5e-13)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0020);
                        return true;

                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Reads the quantity and denomination from the form. A denomination of 0 or less warns. A
        /// quantity per denomination under 0.01 also warns. For example, 0.005 with a denomination
        /// of 1 warns, and so does a quantity of 0.
        /// </summary>
        private bool CheckSaleAmount(XmlElement el, Control src)
        {
            string strDenoQuantity = el.GetAttribute("DenoQuantity");
            string strDenoQuantityType = el.GetAttribute("DenoQuantityType");
            string strQuantity = el.GetAttribute("Quantity");
            string strQuantityType = el.GetAttribute("QuantityType");

            double dtemp_DenoQuantity = 0;
            double dtemp_Quentity = 0;

            Control tempControl = null;
            tempControl = FindControl(strQuantity, srcForm);
            dtemp_Quentity = Tools.GetDblColumnValue(
                HandleEventHelper.GetControlValues(tempControl, strQuantityType));
            tempControl = FindControl(strDenoQuantity, srcForm);
            dtemp_DenoQuantity =
                Tools.GetDblColumnValue(
                    HandleEventHelper.GetControlValues(tempControl, strDenoQuantityType));
            if (dtemp_DenoQuantity > 0)
            {
                if (dtemp_Quentity / dtemp_DenoQuantity < 0.01)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0021);
                    return true;
                }
            }
            else
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0022);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Decides whether a retail voucher may be printed, based on its fbitNegative value. When
        /// no voucher row is found, ExecuteScalar returns null and the method returns true without
        /// a message. A NULL column comes back as DBNull, whose text is empty, so it passes.
        /// </summary>
        private bool CheckPrint(XmlElement el, Control src)
        {
            string strRetailVouchID = el.GetAttribute("RetailVouchID");
            string strRetailVouchIDType = el.GetAttribute("RetailVouchIDType");

            Control tempControl = null;
            tempControl = FindControl(strRetailVouchID, this.srcForm);
            string sRetailVouchID =
                Tools.GetStringColumnValue(
                    HandleEventHelper.GetControlValues(tempControl, strRetailVouchIDType));

            string str3 = string.Format("SELECT fbitNegative from RetailVouch Where fchrRetailVouchID ='{0}'",
                                 EscapeSqlLiteral(sRetailVouchID));

            object ofbitNegative = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, str3);
            if (ofbitNegative == null)
            {
                return true;
            }
            // A value of "2" blocks printing only when RetailSuspendAllowPrint is false. The
            // setting defaults to true when it is not set.
            if (ofbitNegative.ToString() == "2" && !SysPara.GetBoolean("RetailSuspendAllowPrint", true))
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0023);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Runs the statement in the Sql attribute. With SQLType "C", the escaped value of the
        /// named control is placed into {0} first. With "S", the text runs unchanged. Any other
        /// type runs nothing. A SqlException is shown in an error box, with its message appended,
        /// and is not rethrown.
        /// </summary>
        private void SqlOperate(XmlElement el, Control src)
        {
            string strControlName = el.GetAttribute("Control");
            string strControlType = el.GetAttribute("ControlType");
            string strSQLType = el.GetAttribute("SQLType");
            string strSql = el.GetAttribute("Sql");

            string strControlValue = "";
            if (strSQLType == "C")
            {
                Control tempControl = FindControl(strControlName, this.srcForm);
                strControlValue = HandleEventHelper.GetControlValues(tempControl, strControlType);
                string strSelect = string.Format(strSql, EscapeSqlLiteral(strControlValue));
                SqlConnection dbConnection = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                try
                {
                    SqlAccess.ExecuteNonQuery(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, strSelect);
                }
                catch (SqlException sqlexc)
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0024 + sqlexc.Message);
                }
            }
            if (strSQLType == "S")
            {
                SqlConnection dbConnection = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                try
                {
                    SqlAccess.ExecuteNonQuery(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, strSql);
                }
                catch (SqlException sqlexc)
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0024 + sqlexc.Message);
                }
            }
        }

        /// <summary>
        /// Formats the Sql template with the escaped value of the Source control, reads the "Value"
        /// column of the first row, and writes it to Property on the target Control. The write only
        /// happens when the NullBack attribute is "1". In that case an empty string is written when
        /// no row came back or the query failed. A missing NullBack attribute reads as empty, so
        /// nothing is written.
        /// </summary>
        private void FillControlBack(XmlElement el, Control src)
        {
            IDataReader odr = null;
            string strValue = "";
            string strFilter = "";
            string NullBack = "0";
            string ControlName = el.GetAttribute("Control");
            string Source = el.GetAttribute("Source");
            string Property = el.GetAttribute("Property");
            string Default = Tools.GetStringAttribute(el, "Default");
            string strSql = el.GetAttribute("Sql");
            string strControlType = el.GetAttribute("ControlType");
            NullBack = el.GetAttribute("NullBack");
            Control tempControl = FindControl(Source, this.srcForm);
            strFilter = HandleEventHelper.GetControlValues(tempControl, strControlType);

            try
            {

                string sql = string.Format(strSql, EscapeSqlLiteral(strFilter));

                SqlConnection dbConnection = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                odr = SqlAccess.ExecuteReader(dbConnection, CommandType.Text, sql);

                if ((odr.Read()))
                {
                    strValue = Tools.GetStringColumnValue(odr["Value"]);
                }
            }
            catch (SqlException)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0025);
            }
            finally
            {
                if (odr != null && !odr.IsClosed)
                    odr.Close();

            }

            Control tempControl1 = FindControl(ControlName, this.srcForm);
            if (NullBack == "1")
                SetControlProperty(tempControl1, Property, strValue);
        }

        /// <summary>
        /// Copies one field from the event's args.Xml row into a control property. When the root of
        /// that XML has no child elements, nothing happens. An empty SourceColumn clears the
        /// property to an empty string.
        /// </summary>
        private void FillControl(XmlElement el, Control src)
        {
            string strControlName = el.GetAttribute("Control");
            string strColumnName = el.GetAttribute("SourceColumn");
            string strControlProperty = el.GetAttribute("Property");
            string strDeValue = Tools.GetStringAttribute(el, "Default");
            XmlDocument args_Xml = new XmlDocument();
            args_Xml.LoadXml(this.args.Xml);

            if (args_Xml.DocumentElement.ChildNodes.Count > 0)
            {
                Control control = FindControl(strControlName, srcForm);
                //If Column Name is not null
                //then populate the contents of the column
                //else empty the control
                if (strColumnName != "")
                {
                    //If Colum Not Present Then Skip
                    XmlNode xmlNode = args_Xml.DocumentElement.SelectSingleNode(strColumnName);
                    // The row has no element for the column, so a value is written only in the
                    // cases below, and only from the Default attribute. A null default is never
                    // written.
                    if (xmlNode == null)
                    {
                        // The length guard keeps Substring from throwing on names shorter than
                        // eight characters. For example, "fchrFree3" passes and gives the suffix
                        // "3".
                        if (strControlName.Length >= 8 && (strControlName.Substring(0, 8) == "fchrFree"))//自定义项
                        {//消费管理-商品资料资料导入：判断某个启用自定义项为Y时，在资料列表显示有值，但字段数据库中有空的字段导致数据导入不成功的问题
                            XmlNode qyZdy = args_Xml.DocumentElement.SelectSingleNode("ScanCode");
                            if (qyZdy == null)
                            {
                                // With no ScanCode element, the element name is built from a fixed
                                // prefix plus the control name's suffix. The default is written
                                // only when that element exists and its value reads as false.
                                string qyzdy = "启用自由项" + strControlName.Substring(8, strControlName.Length - 8);
                                XmlNode xmlboolNode = args_Xml.DocumentElement.SelectSingleNode(qyzdy); //启用自定义项
                                if (xmlboolNode != null && !Tools.GetBoolColumnValue(xmlboolNode.InnerText))
                                    if (strDeValue != null)
                                        SetControlProperty(control, strControlProperty, strDeValue);
                            }
                            else
                            {
                                // When a ScanCode element is present, the default is written only
                                // if the control was found.
                                if (control != null)//使用自由项
                                {
                                    if (strDeValue != null)
                                        SetControlProperty(control, strControlProperty, strDeValue);
                                    return;
                                }
                                
                            }
                        }
                        else
                        {
                            if (control != null)
                            {
                                if (strDeValue != null)
                                    SetControlProperty(control, strControlProperty, strDeValue);
                            }
                            return;
                        }
                        return;
                    }
                    // The column exists but the control is not on the form, so there is nothing to
                    // fill.
                    if (control == null)
                        return;
                    
                    SetControlProperty(control, strControlProperty, xmlNode.InnerText);
                }
                else
                {
                    SetControlProperty(control, strControlProperty, "");
                }
            }
            args_Xml = null;
        }

        /// <summary>
        /// Validates the source control's ControlValue against the regular expression in the Value
        /// attribute. A pattern that fails to compile shows an error naming the pattern.
        /// Regex.IsMatch succeeds on a match anywhere in the text, so a pattern must be anchored
        /// with ^ and $ to check the whole value.
        /// </summary>
        private void CheckValidate(XmlElement el, Control src)
        {
            Regex r = null;
            try
            {
                r = new System.Text.RegularExpressions.Regex(el.GetAttribute("Value"));
            }
            catch (Exception)
            {
                RetailMessageBox.ShowError(String.Format(UFIDA_Retail_Components.RES_STR_INFO_0341, el.GetAttribute("Value")));
            }
                

            string strValue = (string) src.GetType().InvokeMember("ControlValue", BindingFlags.GetProperty, null, src, null);
            if (r.IsMatch(strValue))
                return;
            // When the value does not match, the originating event is cancelled. This requires
            // args.SourceArgs to be a CancelEventArgs, because the cast throws otherwise.
            System.ComponentModel.CancelEventArgs cx = (System.ComponentModel.CancelEventArgs) this.args.SourceArgs;
            cx.Cancel = true;
        }

        /// <summary>
        /// Passes the node and its parameters on to DealNodeEvent and always returns -1, whatever
        /// that call does.
        /// </summary>
        private int CalCyc(XmlNode curNode, Control src, params object[] oParams)
        {
            DealNodeEvent(curNode, src, oParams);
            return -1;
        }

        /// <summary>
        /// 检查入库单 是否为原码
        /// </summary>
        public void CheckStoreInputType(XmlElement el, Control src)
        {
            // Attributes name the control that receives the result (ConsultControl), the property
            // to set on it (ConsultType) and the detail column to inspect (Fromcode).
            string consultControl = el.GetAttribute("ConsultControl");
            string consultType = el.GetAttribute("ConsultType");
            string codeType = "0";
            string strFromCode = el.GetAttribute("Fromcode");
            Control control = null;  //含有consultControl

            ExUltraGrid dg = null;
            DataTable Detailtable = new DataTable();
            DataSet ds = new DataSet();
            DataRow drCurrent = null;
            // The detail grid must be bound to a DataSet that contains the detail table, because
            // the casts and indexing here assume it.
            dg = this.InitFormClass.DGrid;
            ds = (DataSet)dg.DataSource ;
            Detailtable = ds.Tables[ApplicationConstraints.DetailTableName];
            DataTable dtCopy = Detailtable.Copy();
            // AcceptChanges on the copy removes rows marked as deleted and leaves the rest
            // unchanged, so the scan sees only live rows.
            dtCopy.AcceptChanges();  
         
            // -1 is the result when no row decides the type: the table is empty, Fromcode is
            // empty, the column is missing, or every row has an empty fchrItemID.
            codeType = "-1";
            if (dtCopy.Rows.Count != 0)
            {
                for (int rowI = 0; rowI < dtCopy.Rows.Count; rowI++)
                {
                    drCurrent = dtCopy.Rows[rowI];
                    if (drCurrent.RowState != DataRowState.Deleted)
                    {
                        // Rows without an item ID are skipped only when the table has an
                        // fchrItemID column.
                        if (drCurrent.Table.Columns.Contains("fchrItemID") == true && Tools.GetStringColumnValue(drCurrent["fchrItemID"]) == "")
                        {
                            continue;
                        }
                        // The first row that has an item decides the result. An empty Fromcode
                        // value gives "0", and any other value gives "1". The loop then stops, so
                        // later rows are never checked.
                        if (strFromCode != "" && drCurrent.Table.Columns.Contains(strFromCode) && drCurrent.RowState != DataRowState.Deleted)//生产单位
                        {
                            if (Tools.GetStringColumnValue(drCurrent[strFromCode]) == "")
                            {
                                codeType = "0";
                                break;
                            }
                            else
                            {
                                codeType = "1";                                
                                break;
                            }                       
                        }
                    }
                }
            }
            // The result "-1", "0" or "1" is written to the property named by ConsultType on the
            // consult control, even when no row decided it.
            control = FindControl(consultControl, srcForm);
            SetControlProperty(control, consultType, codeType);
        }
    }
}
