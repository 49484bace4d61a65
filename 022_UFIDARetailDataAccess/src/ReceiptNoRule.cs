/*
 * Builds the next document number for a receipt type from rules in an XML file. The number is a
 * fixed prefix from the matching ReceiptRow element, plus parts that GetNodeValue takes from
 * system parameters or the date, plus a zero-padded sequence one past the highest existing number
 * with that prefix in the configured table. InitReceiptNoRule loads the rules once into the static
 * Root, which both numbering methods share. SetNewReceiptNoWithTran reads inside the caller's
 * transaction and falls back to SetNewReceiptNo when none is given. SetNewReceiptNo also honours
 * an extra filter and an account/store suffix, and empty results signal failure.
 */
using System;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataAccess
{
    public class ReceiptNoRule
    {
        /// <summary>
        /// Cached document element of the rules XML; it stays null until InitReceiptNoRule loads
        /// successfully and is then reused by every call.
        /// </summary>
        private static XmlElement Root = null;

        /// /// <summary>
        /// //根据单据类型和日期得到编号
        /// </summary>
        /// <param name="Tran">IDbTransaction</param>
        /// <param name="receiptType">string</param>
        /// <param name="date">DateTime</param>
        /// <param name="ErrDesc">refstring</param>
        /// <returns></returns>
        public static string SetNewReceiptNoWithTran(System.Data.IDbTransaction Tran, string receiptType, DateTime date, ref string ErrDesc)
        {
            // Without a transaction the call takes the standalone path, which reads through its
            // own connection.
            if ((Tran == null)) {
                return SetNewReceiptNo(receiptType, date, ref ErrDesc);
            }
            if (receiptType.Equals(""))
            {
                return "";
            }
            // ErrDesc must be empty on entry, because any non-empty value here is treated as a
            // load failure.
            if ((Root == null))
            {
                InitReceiptNoRule(ref ErrDesc);
                if (ErrDesc != "")
                {
                    return "";
                }
            }
            // Picks the first ReceiptRow under the root whose 名称类型 attribute equals receiptType;
            // an unknown type returns an empty number.
            XmlElement node = (XmlElement)Root.SelectSingleNode(("ReceiptRow[@名称类型=\'" 
                            + (receiptType + "\']")));
            if ((node == null)) {
                return "";
            }

            //为每个单据类型设置编号规则
            string fcode = node.GetAttribute("编号对应字段");	//编号字段
            string tablename = node.GetAttribute("对应单据主表");		//主表表名
            int No;
            string Prefix = node.GetAttribute("单据前缀");				//单据前缀
            // The 流水号长度 attribute must hold an integer, or int.Parse throws out of this method.
            int CodeLen = int.Parse(node.GetAttribute("流水号长度"));	//流水号长度
            Prefix = (Prefix + GetNodeValue(node, date));
            // For example, prefix "AB" plus node value "X1" gives "ABX1", so PrefixLen is 4 and
            // only codes starting with those four characters are compared.
            int PrefixLen = Prefix.Length;
            DataSet ds = new DataSet("One");
            string sql = ("select Max(" + fcode + ")  from " + tablename + " with (nolock) where Substring(" + fcode + ",1," 
                            + PrefixLen + ")=\'" + Prefix.Replace("'", "''") + "\'");
            // The update matches no rows, so it changes no data; it runs on the same transaction
            // before the maximum is read.
            SqlAccess.ExecuteNonQuery(Tran, CommandType.Text, ("update " + (tablename + (" set " + (fcode + "=\'\' Where 1=2"))))
            );
            SqlAccess.FillDataset(Tran, CommandType.Text, sql, ds, "One");
            // MAX over no rows comes back as DBNull rather than null, so it is the empty-string
            // check below that starts numbering at 1.
            if ((ds.Tables[0].Rows[0][0] == null)) {
                No = 1;
            } else {
                //编号
                string Code = ds.Tables[0].Rows[0][0].ToString();
                if (Code.Equals("")) {
                    No = 1;
                } else {
                    // With max "ABX10012" and PrefixLen 4, the tail "0012" parses to 12, giving
                    // 13; a tail that isn't digits makes int.Parse throw.
                    No = (int.Parse(Code.Substring(PrefixLen)) + 1);
                }
            }
            ds = null;
            // The custom format pads with zeros to CodeLen digits: 13 with CodeLen 4 gives "0013"
            // and the result "ABX10013". A number wider than CodeLen is written in full.
            return (Prefix + No.ToString(new string('0', CodeLen)));
        }

        //根据单据类型和日期得到编号
        /// /// <summary>
        /// //根据单据类型和日期得到编号
        /// </summary>
        /// <param name="receiptType">string</param>
        /// <param name="date">DateTime</param>
        /// <param name="ErrDesc">refstring</param>
        /// <returns></returns>
        public static string SetNewReceiptNo(string receiptType, DateTime date, ref string ErrDesc)
        {
            if (receiptType.Equals(""))
            {
                return "";
            }
            if ((Root == null))
            {
                InitReceiptNoRule(ref ErrDesc);
                if (ErrDesc != "")
                {
                    return "";
                }
            }
            XmlElement node = (XmlElement)Root.SelectSingleNode(("ReceiptRow[@名称类型=\'" 
                            + (receiptType + "\']")));
            if ((node == null)) {
                return "";
            }
            string AttachStr = null;
            bool AttachSuffix = false;

            // 附加条件 is SQL text appended to the WHERE clause as it stands; 附加后缀 turns on the
            // account and store suffix below.
            if ((node.HasAttribute("附加条件") == true)) {
                AttachStr = node.GetAttribute("附加条件");
            }

            if ((node.HasAttribute("附加后缀") == true)) {
                AttachSuffix = Tools.GetBoolColumnValue(node.GetAttribute("附加后缀"));
            }

            //为每个单据类型设置编号规则
            string fcode = node.GetAttribute("编号对应字段");	//编号字段
            string tablename = node.GetAttribute("对应单据主表");		//主表表名
            string retStr;
            int No;
            string Prefix = node.GetAttribute("单据前缀");				//单据前缀
            int CodeLen = int.Parse(node.GetAttribute("流水号长度"));	//流水号长度
            Prefix = (Prefix + GetNodeValue(node, date));
            int PrefixLen = Prefix.Length;

            DataSet ds;
            string sql;

            try
            {
                ds = new DataSet("One");
                sql = "";

                // With an extra condition there is no length filter, so suffixed numbers can be
                // the maximum. Without one, only codes exactly PrefixLen plus CodeLen long count,
                // e.g. 8 characters for "ABX1" and 4 digits.
                if ((AttachStr != null && AttachStr.Length > 0))
                {
                    sql = ("select Max(" + fcode + ")  from " + tablename + " with (nolock) where Substring(" + fcode + ",1," 
                                + PrefixLen + ")=\'" + Prefix.Replace("'", "''") + "\' ");
                    sql += " AND " + AttachStr;
                }
                else
                {
                    sql = ("select Max(" + fcode + ")  from " + tablename + " with (nolock) where Substring(" + fcode + ",1," 
                                + PrefixLen + ")=\'" + Prefix.Replace("'", "''") + "\' and len(" + fcode + ")=" + Convert.ToString(
                                    PrefixLen + CodeLen));
                }

                // Reads through the SysConn system connection, independent of any caller
                // transaction.
                SqlAccess.FillDataset(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, sql, ds, "One");
                if ((ds.Tables[0].Rows[0][0] == null))
                {
                    No = 1;
                }
                else
                {
                    //编号
                    string Code = ds.Tables[0].Rows[0][0].ToString();
                    if (Code.Equals(""))
                    {
                        No = 1;
                    }
                    else
                    {
                        // Drops the prefix and anything from the first underscore on, so
                        // "ABX10012_ACC01S1" gives "0012" and then 13.
                        string tmpCode = Code.Substring(PrefixLen);
                        int index = tmpCode.IndexOf('_');
                        if (index != -1)
                        {
                            tmpCode = tmpCode.Substring(0, index);
                        }
                        No = int.Parse(tmpCode) + 1;
                    }
                }
                retStr = (Prefix + No.ToString(new string('0', CodeLen)));

                #region 增加分店和仓库编号后缀
                // The suffix is "_" plus at most 6 characters of AccountCode and at most 10 of
                // StoreCode, e.g. "ABX10013_ACC01S1".
                if (AttachSuffix == true)
                {
                    retStr += "_";
                    if (Tools.GetStringSysPara("AccountCode").Length > 6)
                    {
                        retStr += Tools.GetStringSysPara("AccountCode").Substring(0, 6);
                    }
                    else
                    {
                        retStr += Tools.GetStringSysPara("AccountCode");
                    }
                    if (Tools.GetStringSysPara("StoreCode").Length > 10)
                    {
                        retStr += Tools.GetStringSysPara("StoreCode").Substring(0, 10);
                    }
                    else
                    {
                        retStr += Tools.GetStringSysPara("StoreCode");
                    }
                }
                #endregion
                ds = null;
                // 防止生成的编号过长,导致事务异常回滚
                if (retStr.Length > 30)
                {
                    retStr = retStr.Substring(0, 30);
                }

            }
            catch (Exception e)
            {
                // Any failure in the block, including a parse error on an existing number, reports
                // its message through ErrDesc and returns an empty string.
                ErrDesc = e.Message;
                retStr = "";
            }

            return retStr;
        }

        /// <summary>
        /// Concatenates one value per child element of the rule in document order; elements with
        /// other names add nothing. Each value is cut to the element's Length attribute, so its
        /// source must have at least Length characters.
        /// </summary>
        static private string GetNodeValue(XmlElement node, DateTime date)
        {
            string str = "";
            foreach (XmlElement subNode in node.ChildNodes)
            {
                string Rule = Tools.GetStringAttribute(subNode, "取值");	//取值的规则
                int Length = Tools.GetIntAttribute(subNode, "Length");
                string Format = Tools.GetStringAttribute(subNode, "Format");
                string value = "";
                switch (subNode.Name)
                {
                    case "分店简称":
                        value = SysPara.GetSysPara(Tools.GetStringAttribute(subNode, "Value")).ToString().Substring(0, Length);
                        break;
                    case "部门简称":
                        value = SysPara.GetSysPara(Tools.GetStringAttribute(subNode, "Value")).ToString().Substring(0, Length);
                        break;
                    case "仓库简称":
                        value = SysPara.GetSysPara(Tools.GetStringAttribute(subNode, "Value")).ToString().Substring(0, Length);
                        break;
                    // Takes either a DateTime system parameter named by Value, when 取值 is SysPara,
                    // or the passed date, and formats it with Format; e.g. Format "yyyyMMdd" with
                    // Length 6 keeps year and month.
                    case "日期字段":
                        if (Rule.Equals("SysPara"))
                        {
                            DateTime d = (DateTime)SysPara.GetSysPara(Tools.GetStringAttribute(subNode, "Value"));
                            value = d.ToString(Format).Substring(0, Length);
                        }
                        else
                        {
                            value = date.ToString(Format).Substring(0, Length);
                        }
                        break;
                }
                str+=value;				
            }
            return str;
        }

        public static void InitReceiptNoRule(ref string ErrDesc)
        {
            var doc = new XmlDocument();
            // With no resolver, the loader does not fetch external resources referenced by the
            // file.
            doc.XmlResolver = null;
            try
            {
                // Only XmlException is caught; other load errors such as a missing file propagate
                // to the caller. On failure Root stays null, so the next call tries to load again.
                doc.Load(SysPara.GetSysPara("DataPath") + "\\xml\\Assemblys\\ReceiptNoRule.xml");
            }
            catch (XmlException XmlExp)
            {
                ErrDesc = XmlExp.Message;
                return;
            }
            Root = doc.DocumentElement;
        }
    }
}
