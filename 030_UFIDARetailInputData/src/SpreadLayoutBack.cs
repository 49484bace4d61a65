/*
 * Builds a pivoted report table from the first table of the report data source, with one row per
 * distinct item code. It starts with item description columns and any of the sixteen
 * custom-definition columns that are not hidden. It then adds one decimal column for each back
 * note read from BackNotes and each chosen measure. Two passes over the source rows follow: the
 * first creates the item rows, and the second copies descriptive values and measure values into
 * them. Lookups run through SqlAccess against SysPara.ConnectionString, and the result is returned
 * as a new DataSet holding only that table.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Report;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;




namespace UFIDA.Retail.InputData
{
   public  class SpreadLayoutBack
    {
       /// <summary>
       /// Returns null when there is no source data. Otherwise the column layout is decided first,
       /// then the rows are filled. For example, measures "数量,金额" and back notes "A" and "B"
       /// produce the columns "  (数量)", "A(数量)", "B(数量)", "  (金额)", "A(金额)" and "B(金额)", after the
       /// fixed and custom columns.
       /// </summary>
       public DataSet GetSpreadDataSourceBack(object sender, ReportEventArgs e)
       {
           DataSet ds = new DataSet();
        
               // An absent or table-less source gives null, not an empty DataSet.
               if (e.DataSource == null || e.DataSource.Tables.Count == 0)
               {                   
                   return null;
               }

               DataTable dt = e.DataSource.Tables[0];

               //构造新的数据集
               DataTable dtNew = new DataTable();
               //将第一栏数据填充到新数据集；
               DataColumn dclItemCode = new DataColumn("fchritemcode");
               dtNew.Columns.Add(dclItemCode);
           
               DataColumn dclItemName = new DataColumn("fchrItemName");//名称
               dtNew.Columns.Add(dclItemName);

               DataColumn dclItemYear = new DataColumn("fchrYear");//年份
               dtNew.Columns.Add(dclItemYear);

               DataColumn dclItemQuarter = new DataColumn("fchrQuarter");//季
               dtNew.Columns.Add(dclItemQuarter);


               DataColumn dclItemSpec = new DataColumn("fchrSpec");//规格
               dtNew.Columns.Add(dclItemSpec);

               DataTable dtItemUserDef = ItemUserDefDataTable();
               DataTable dtUDefIsHiddenList = ItemUDefIsHiddenListDataTable();//商品自定义类型是否显示
               string strIsHidden = "";
               // A custom column appears only when its definition is in use and flagged for the
               // input list, because GetItemCDefIsHidden answers "True" in every other case.
               for (int i = 1; i <= 16; i++)
               {
                   strIsHidden = GetItemCDefIsHidden(dtUDefIsHiddenList, "fchrItemCDef" + i.ToString());
                   if (!strIsHidden.Equals("True"))
                   {
                       DataColumn dclItemCDefIUD = new DataColumn("fchrItemCDef" + i.ToString());
                       dtNew.Columns.Add(dclItemCDefIUD);
                   } 
               }

            

               string strQuarParam = "";
               string [] quaParam = new string[2];

            
              // The sixth query control carries a comma-separated list of measures. An empty value
              // selects all three.
              if (((RefControl)e.QueryControls[5]).ControlValue == "")
              {
               strQuarParam = "数量,金额,单数";
               quaParam = strQuarParam.Split(',');
              }
            else
               {
                  quaParam = ((RefControl)e.QueryControls[5]).ControlValue.Split(',');
               }
            
            
               // The union adds a back note of two spaces, and the sort puts it first. Source rows
               // whose note is that blank value therefore get their own columns.
               string strSelect = "select fchrBackNotes from BackNotes union select '  ' as fchrBackNotes order by fchrBackNotes";
               DataSet dsFirmElements = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSelect);
               for (int i = 0; i < quaParam.Length; i++)
               {
                   // Reading stops at the first empty entry, so a trailing comma such as "数量,"
                   // yields only the 数量 columns.
                   if (string.IsNullOrEmpty(quaParam[i]))
                   {
                       break;
                    
                   }
                   foreach (DataRow drFirmItem in dsFirmElements.Tables[0].Rows)
                   {
                       // Each column name is the note text followed by the measure in parentheses.
                       // A measure listed twice gives a duplicate name, and Columns.Add throws.
                       DataColumn dclItemBackNotes = new DataColumn(drFirmItem["fchrBackNotes"].ToString() + "(" + quaParam[i].ToString() + ")", typeof(decimal));//备注
                       dtNew.Columns.Add(dclItemBackNotes);
                   }
               }
               DataRow row=null;
                int iExist = 0;
                
               //循环处理。
               foreach (DataRow dataRow in dt.Rows)
               {
                   iExist = 0;
                   foreach(DataRow drNew in dtNew.Rows)
                   {
                       if (drNew["fchritemCode"].ToString() == dataRow["fchritemCode"].ToString())
                       {
                           iExist++;
                       }
                   }
                   if (iExist == 0)
                       {
                        row = dtNew.NewRow();
                        row["fchritemCode"] = dataRow["fchritemCode"].ToString();
                        
                        dtNew.Rows.Add(row);
                        
                       }
            
               }


               try
              {
                // Second pass: every source row is compared with every output row, column and
                // measure. Cells are only set where the item codes match, so the work grows with
                // rows × rows × columns × measures. Any exception ends the whole fill and keeps
                // the cells set so far.
                foreach (DataRow dataRow in dt.Rows)
                   {
                    foreach (DataRow drNew in dtNew.Rows)
                    {
                        foreach (DataColumn column in dtNew.Columns)
                        {
                            for (int i = 0; i < quaParam.Length; i++)
                            {
                                if (!string.IsNullOrEmpty(quaParam[i]))
                                {
                                    // A measure cell is written when its name equals this source
                                    // row's note plus the measure. Given a source row with code
                                    // P1, note A, flotquantity 5 and flotmoney 20, P1's "A(数量)"
                                    // becomes 5 and "A(金额)" becomes 20. A later source row for P1
                                    // and A overwrites these cells rather than adding to them. The
                                    // string value is converted to decimal by the column.
                                    if (column.ColumnName == dataRow["fchrbacknotes"].ToString() + "(" + quaParam[i].ToString() + ")" && drNew["fchritemCode"].ToString() == dataRow["fchritemCode"].ToString())
                                    {
                                        switch (quaParam[i])
                                        {
                                            case "数量":
                                                drNew[column.ColumnName] = dataRow["flotquantity"].ToString();
                                                break;
                                            case "金额":
                                                drNew[column.ColumnName] = dataRow["flotmoney"].ToString();
                                                break;
                                            case "单数":
                                                drNew[column.ColumnName] = dataRow["flotnumber"].ToString();
                                                break;
                                        }
                                    }

                                    // Every column whose name contains none of the measure words
                                    // is copied by the same name from the source row. The source
                                    // must therefore have columns named fchrItemName, fchrYear and
                                    // so on, plus each visible custom column.
                                    if (drNew["fchritemCode"].ToString() == dataRow["fchritemCode"].ToString() && column.ColumnName.IndexOf("数量") < 0 && column.ColumnName.IndexOf("金额") < 0 && column.ColumnName.IndexOf("单数") < 0)
                                    {
                                        drNew[column.ColumnName] = dataRow[column.ColumnName].ToString();
                                    }
                                }
                            }
                        }

                    }

                }
              }
              catch (Exception ex)
              {
                  string strError = ex.Message;
              }


               ds.Tables.Add(dtNew);
               return ds;
        }
        
        /// <summary>
        /// Loads the distinct database names and items of the 商品 custom definitions. Returns an
        /// empty table when the query gives no result.
        /// </summary>
        private DataTable ItemUserDefDataTable()
        {
            //载入类型列头
            string sSql = "SELECT  distinct fchrDicDbName, fchrItem FROM RMUserDefBase WHERE fchrClass = '商品'";
            DataSet dsUserDef;
            dsUserDef = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sSql);
            DataTable dtNew = new DataTable();
            if (dsUserDef != null && dsUserDef.Tables.Count > 0)
            {
                dtNew = dsUserDef.Tables[0];
            }

            return dtNew;
        }
        /// <summary>
        /// Filters through the table's DefaultView, so each call replaces that view's RowFilter. A
        /// missing definition or an empty Hidden value both count as "True".
        /// </summary>
        private  string GetItemCDefIsHidden(DataTable objTable, string fieldName)
        {
            string strIsHidden = "";
            DataView dataView = objTable.DefaultView;
            dataView.RowFilter = string.Format("fchrDicDbName='{0}'", fieldName);
            DataTable dtNew = dataView.ToTable();
            if (dtNew.Rows.Count < 1)
            {
                return "True";
            }
            strIsHidden = Tools.GetStringColumnValue(dtNew.Rows[0]["Hidden"]);
            if (strIsHidden.Equals(""))
            {
                strIsHidden = "True";
            }
            return strIsHidden;
        
        }
        /// <summary>
        /// 商品自定义类型是否隐藏
        /// </summary>
        /// <returns></returns>
        private DataTable ItemUDefIsHiddenListDataTable()
        {
            System.Text.StringBuilder sbSql=new System.Text.StringBuilder() ; 
             // Only used 商品 definitions are listed. An input-list flag of 1 maps to 'False'
             // (shown), and all other values fall through to 'True'.
             sbSql.Append(" select fchrDicDbName,(CASE WHEN fbitInputList=1 THEN 'False' WHEN fbitInputList=0 THEN 'True' ");
            sbSql.Append(" WHEN fbitInputList='True' THEN 'False' WHEN fbitUsed='False' THEN \t'True'\tELSE 'True' END ) as Hidden  ");  
            sbSql.Append("  FROM RMUserDefBase WHERE fbitUsed=1 and fchrClass = '商品' "); 
            DataSet dsUserDef;
            dsUserDef = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbSql.ToString());
            DataTable dtNew = new DataTable();
            if (dsUserDef != null && dsUserDef.Tables.Count > 0)
            {
                dtNew = dsUserDef.Tables[0];
            }

            return dtNew;
        }
    }
}
