/*
 * Copies position (storage location) data between controls on a retail entry form and its detail
 * grid, with each call driven by attributes of a configuration node passed in the event args.
 * SetPositionControlValue fills the reference controls named in the configuration, taking the
 * position from the sender's reference-lookup XML or, failing that, from database functions chosen
 * by voucher direction. UpdatePositionData writes reference-control properties back into the
 * current row of the grid's DTDetail table. It uses GetCurrentTableRowIndex to turn the grid's
 * visible row number into a table index, and IsBlankRow to skip untouched rows.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using System.Xml;

namespace UFIDA.Retail.InputData
{
    public class ExteriorFunctionForPosition
    {
        public void SetPositionControlValue(object sender, ExternalMethodCallArgs args)
        {
            Control pControl = sender as Control;
            Form pForm = pControl.FindForm();
            IValueControl valueControl = null;
            string controlValue = "";
            valueControl = pControl as IValueControl;
            controlValue = valueControl.ControlValue;
            // The Control attribute is a comma-separated list of control names looked up on the
            // sender's form; names that resolve to anything other than a RefControl are skipped.
            string[] controlArry = args.ConfigNode.Attributes["Control"].Value.Split(",".ToCharArray());
            string strVouchType = args.ConfigNode.Attributes["VouchType"].Value.ToString();
            for (int i = 0; i < controlArry.Length; i++)
            {
                Control control = HandleEventHelper.FindControl(controlArry[i], pForm);
                if (control is RefControl)
                {
                    if (sender is RefControl)
                    {
                        // The sender's lookup result XML is preferred because it can carry the
                        // position ID, code and name together. The database path below only runs
                        // when that XML has no non-empty fchrPosID element.
                        XmlDocument resultDoc = new XmlDocument();
                        resultDoc.LoadXml((sender as RefControl).ResultXMl);
                        XmlNode fchrPosId = resultDoc.SelectSingleNode("//fchrPosID");
                        if (fchrPosId != null && !string.IsNullOrEmpty(fchrPosId.InnerText))
                        {
                            // The code and name are each set only when present and non-empty, so a
                            // missing element leaves that property as it was rather than blanking
                            // it.
                            args.HandleEvent.SetControlProperty(control, "ControlValue", fchrPosId.InnerText);
                            XmlNode fchrPosCode = resultDoc.SelectSingleNode("//fchrPosCode");
                            if (fchrPosCode != null&& !string.IsNullOrEmpty(fchrPosCode.InnerText))
                            {
                                args.HandleEvent.SetControlProperty(control, "RefNo", fchrPosCode.InnerText);
                            }
                            XmlNode fchrPosName = resultDoc.SelectSingleNode("//fchrPosName");
                            if (fchrPosName != null && !string.IsNullOrEmpty(fchrPosName.InnerText))
                            {
                                args.HandleEvent.SetControlProperty(control, "RefName", fchrPosName.InnerText);
                            }
                        }
                        else
                        {
                            // Both lookups use the sender's own ControlValue and run as two
                            // separate queries. A VouchType other than InVouch or OutVouch sets
                            // both properties to an empty string.
                            args.HandleEvent.SetControlProperty(control, "ControlValue", GetPositionID(controlValue, strVouchType));
                            args.HandleEvent.SetControlProperty(control, "RefName", GetPositionName(controlValue, strVouchType));
                        }
                    }
                    else
                    {
                        args.HandleEvent.SetControlProperty(control, "ControlValue", GetPositionID(controlValue, strVouchType));
                        args.HandleEvent.SetControlProperty(control, "RefName", GetPositionName(controlValue, strVouchType));
                    }
                }
            }
        }
        /// <summary>
        /// Picks the database function by voucher direction, using f_GetPosID for InVouch and
        /// f_GetOutPosID for OutVouch, and runs it as a scalar query. Any other voucher type
        /// returns "" without touching the database.
        /// </summary>
        private string GetPositionID(string fchrItemID,string strVouchType)
        {
            if (strVouchType == "InVouch")
            {
                StringBuilder strSql = new StringBuilder();
                strSql.AppendFormat("select dbo.f_GetPosID('{0}')", EscapeSqlValue(fchrItemID));
                object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
                return Tools.GetStringColumnValue(o);
            }
            else if (strVouchType == "OutVouch")
            {
                StringBuilder strSql = new StringBuilder();
                strSql.AppendFormat("select dbo.f_GetOutPosID('{0}')", EscapeSqlValue(fchrItemID));
                object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
                return Tools.GetStringColumnValue(o);
            }
            return "";
        }
        /// <summary>
        /// Mirrors GetPositionID, but calls the name functions f_GetPosName or f_GetOutPosName.
        /// </summary>
        private string GetPositionName(string fchrItemID, string strVouchType)
        {
            if (strVouchType == "InVouch")
            {
                StringBuilder strSql = new StringBuilder();
                strSql.AppendFormat("select dbo.f_GetPosName('{0}')", EscapeSqlValue(fchrItemID));
                object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
                return Tools.GetStringColumnValue(o);
            }
            else if (strVouchType == "OutVouch")
            {
                StringBuilder strSql = new StringBuilder();
                strSql.AppendFormat("select dbo.f_GetOutPosName('{0}')", EscapeSqlValue(fchrItemID));
                object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
                return Tools.GetStringColumnValue(o);
            }
            return "";
        }

        private string GetPositionNameByPosID(string fchrPosID)
        {
            // An empty or null ID returns at once, so no query is issued for it.
            if (string.IsNullOrEmpty(fchrPosID))
            {
                return string.Empty;
            }
            string strSql = string.Format("SELECT fchrPosName FROM Position WHERE fchrPosID='{0}'", EscapeSqlValue(fchrPosID));
            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
            return Tools.GetStringColumnValue(o);
        }

        /// <summary>
        /// Null becomes an empty string, and each single quote is doubled so the value stays inside
        /// the quoted SQL literal. For example, O'Neil becomes O''Neil.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return (value ?? string.Empty).Replace("'", "''");
        }

        public void UpdatePositionData(object sender, ExternalMethodCallArgs args)
        {
            Control pControl = sender as Control;
            Form pForm = pControl.FindForm();
            try
            {
                // The three attributes are parallel comma-separated lists read by the same index
                // i. ParameterControl and ControlProperty need at least as many entries as
                // ColumnName.
                string[] ParameterArry = args.ConfigNode.Attributes["ParameterControl"].Value.Split(",".ToCharArray());
                string[] ControlPropertyArry = args.ConfigNode.Attributes["ControlProperty"].Value.Split(",".ToCharArray());
                string[] ColumnNameArry = args.ConfigNode.Attributes["ColumnName"].Value.Split(",".ToCharArray());

                System.Data.DataSet ds = (System.Data.DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;

                DataTable objTDetail = ds.Tables["DTDetail"];
                int selectIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                // CurrentRowIndex counts only visible rows, so it is mapped to a table index that
                // skips deleted and detached rows.
                int curIndex = GetCurrentTableRowIndex(objTDetail, selectIndex);
                DataRow objDr = objTDetail.Rows[curIndex];
                if (IsBlankRow(objDr))
                {
                    return;
                }
                for (int i = 0; i < ColumnNameArry.Length; i++)
                {
                    // Names absent from DTDetail are skipped. For the rest, the named property of
                    // the RefControl is read through reflection and stored as its string form.
                    if (objTDetail.Columns.Contains(ColumnNameArry[i]))
                    {
                        RefControl refControl = HandleEventHelper.FindControl(ParameterArry[i], pForm) as RefControl;
                        System.Reflection.PropertyInfo probInfo = args.HandleEvent.GetPropertyInfo(refControl, ControlPropertyArry[i]);
                        string value = probInfo.GetValue(refControl, null).ToString();
                        objDr[ColumnNameArry[i]] = value;
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Counts live rows (neither Deleted nor Detached) until the count reaches selectIndex,
        /// then returns that row's table position. For example, with row states Unchanged, Deleted,
        /// Added and selectIndex 1, live counting reaches 1 at j=2, so 2 is returned. If some live
        /// rows exist but no match is found, selectIndex is returned unchanged.
        /// </summary>
        public int GetCurrentTableRowIndex(DataTable objTDetail, int selectIndex)
        {
            int curIndex = selectIndex;
            int i = -1;
            for (int j = 0; j < objTDetail.Rows.Count; j++)
            {
                if (
                    objTDetail.Rows[j].RowState != DataRowState.Deleted &&
                    objTDetail.Rows[j].RowState != DataRowState.Detached
                )
                {
                    i++;
                }
                if (i.Equals(curIndex))
                {
                    curIndex = j;
                    break;
                }
                else if (j == (objTDetail.Rows.Count - 1) && i == -1)
                {
                    curIndex = j - 1;
                }
            }
            return curIndex;
        }

        /// <summary>
        /// A row counts as blank when every cell equals its column's DefaultValue; a column with no
        /// default compares against DBNull. A null or deleted row is reported as not blank, and the
        /// deleted check also avoids reading cells, which a deleted DataRow refuses.
        /// </summary>
        private bool IsBlankRow(DataRow dr)
        {
            if (dr == null)
            {
                return false;
            }
            if (dr.RowState == DataRowState.Deleted)
            {
                return false;
            }
            foreach (DataColumn dc in dr.Table.Columns)
            {
                if (!dr[dc].Equals(dc.DefaultValue))
                {
                    return false;
                }
            }
            return true;
        }
    }
}
