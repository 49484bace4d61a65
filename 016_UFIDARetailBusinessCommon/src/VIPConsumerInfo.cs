/*
 * Serializes one member record into the XML request that saves it. The caller fills DetailData
 * with a DataTable; ToString reads only its first row, escapes every column value through
 * EscapeArgs and places the values into a fixed Service/RefData/Data/Head/Row template marked as
 * an add. That payload follows a Filter block naming the SaveVipComsumerInfo operation and the UI
 * culture, and both sit inside one DRPServices root. DetailData must be set, with every expected
 * column present, before ToString is called, because nothing here checks it.
 */
using System;
using System.Security;
using System.Text;
using UFIDA.Retail.Common;
using System.Data;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// Holds the member data table and turns its first row into the save request; it sends nothing
    /// itself.
    /// </summary>
    public class VIPConsumerInfo
    {
        /// <summary>
        /// Backing field for DetailData; it has no initial value, so it stays null until the
        /// property is set.
        /// </summary>
        private DataTable dtDetail;
        /// <summary>
        /// 会员明细信息
        /// </summary>
        public DataTable DetailData
        {
            get { return dtDetail; }
            set { dtDetail = value; }
        }

        /// <summary>
        /// Failure cases follow from the indexing: a null table throws NullReferenceException, a
        /// table with no rows throws IndexOutOfRangeException, and an absent column name throws
        /// ArgumentException. Rows after the first are ignored. None of these is caught here, so
        /// they reach the caller. The Filter block is written first, then the Service element, both
        /// inside &lt;DRPServices&gt;.
        /// </summary>
        public override string ToString()
        {
            StringBuilder xmlString = new StringBuilder();

            xmlString.Append("<DRPServices>");
            xmlString.Append("<Filter>");

            // Filter entries use double-quoted attributes with Expression "=" and empty LMark and
            // RMark. The enum is cast to int and formatted with "d", so its plain decimal value is
            // sent.
            xmlString.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>",
                "fintType", "=", "", ((int)VIPPointOperaterType.SaveVipComsumerInfo).ToString("d"), "");
            // The culture name comes from the UICultureName system parameter and is inserted as
            // read.
            xmlString.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>",
               "Language", "=", "", Tools.GetStringSysPara("UICultureName"), "");

            xmlString.Append("</Filter>");

            // The template holds placeholders {0} to {84} and EscapeArgs receives 85 values in the
            // same order, so argument position decides where each column lands. {0}, the consumer
            // id, fills fchrPKValue, BaseDataM2NPKID and fchrvipconsumerid; {1}, the AccountId
            // parameter, fills BaseDataTargetOrgID and fchrAccountID; fchrVIPCusDefine1 to 60 map
            // to {19} to {78}. A new column needs both an appended argument and placeholder {85};
            // a placeholder beyond the argument count makes Format throw FormatException. State is
            // fixed to add and fintAllOrg to -1.
            string _xmlSend = string.Format(
                                        @"<Service><Settings><Username Value='sample'/><Password Value='sample'/><ComMethod Value='VipConsumerSave'/></Settings><RefData><Data fchrPKValue='{0}' MainID='dd578c65-2add-493e-be8d-121b1bfcb712' State='add' BaseDataTargetOrgID='{1}' BaseDataM2NPKID='{0}'><Head><Row><fchrAccountID Value='{1}'/><fchrvipconsumerid Value='{0}'/><fnarconsumername Value='{2}'/><fnarsex Value='{3}'/><fdtmbirthday Value='{4}'/><fchrVIPCardClassID Value='{5}'/><fintBirthdayYear Value='{6}'/><fintBirthdayMonth Value='{7}'/><fintBirthdayDay Value='{8}'/><fnarcertificatetype Value='{9}'/><fnarcertificatecode Value='{10}'/><fnarphone Value='{11}'/><fnarmobilephone Value='{12}'/><fnaremail Value='{13}'/><fnaraddress Value='{14}'/><fnarpostalcode Value='{15}'/><fdtmApplyTime Value='{16}'/><fchrTransactor Value='{17}'/><fchrDigStore Value='{18}'/><fchrVIPCusDefine1 Value='{19}'/><fchrVIPCusDefine2 Value='{20}'/><fchrVIPCusDefine3 Value='{21}'/><fchrVIPCusDefine4 Value='{22}'/><fchrVIPCusDefine5 Value='{23}'/><fchrVIPCusDefine6 Value='{24}'/><fchrVIPCusDefine7 Value='{25}'/><fchrVIPCusDefine8 Value='{26}'/><fchrVIPCusDefine9 Value='{27}'/><fchrVIPCusDefine10 Value='{28}'/><fchrVIPCusDefine11 Value='{29}'/><fchrVIPCusDefine12 Value='{30}'/><fchrVIPCusDefine13 Value='{31}'/><fchrVIPCusDefine14 Value='{32}'/><fchrVIPCusDefine15 Value='{33}'/><fchrVIPCusDefine16 Value='{34}'/><fchrVIPCusDefine17 Value='{35}'/><fchrVIPCusDefine18 Value='{36}'/><fchrVIPCusDefine19 Value='{37}'/><fchrVIPCusDefine20 Value='{38}'/><fchrVIPCusDefine21 Value='{39}'/><fchrVIPCusDefine22 Value='{40}'/><fchrVIPCusDefine23 Value='{41}'/><fchrVIPCusDefine24 Value='{42}'/><fchrVIPCusDefine25 Value='{43}'/><fchrVIPCusDefine26 Value='{44}'/><fchrVIPCusDefine27 Value='{45}'/><fchrVIPCusDefine28 Value='{46}'/><fchrVIPCusDefine29 Value='{47}'/><fchrVIPCusDefine30 Value='{48}'/><fchrVIPCusDefine31 Value='{49}'/><fchrVIPCusDefine32 Value='{50}'/><fchrVIPCusDefine33 Value='{51}'/><fchrVIPCusDefine34 Value='{52}'/><fchrVIPCusDefine35 Value='{53}'/><fchrVIPCusDefine36 Value='{54}'/><fchrVIPCusDefine37 Value='{55}'/><fchrVIPCusDefine38 Value='{56}'/><fchrVIPCusDefine39 Value='{57}'/><fchrVIPCusDefine40 Value='{58}'/><fchrVIPCusDefine41 Value='{59}'/><fchrVIPCusDefine42 Value='{60}'/><fchrVIPCusDefine43 Value='{61}'/><fchrVIPCusDefine44 Value='{62}'/><fchrVIPCusDefine45 Value='{63}'/><fchrVIPCusDefine46 Value='{64}'/><fchrVIPCusDefine47 Value='{65}'/><fchrVIPCusDefine48 Value='{66}'/><fchrVIPCusDefine49 Value='{67}'/><fchrVIPCusDefine50 Value='{68}'/><fchrVIPCusDefine51 Value='{69}'/><fchrVIPCusDefine52 Value='{70}'/><fchrVIPCusDefine53 Value='{71}'/><fchrVIPCusDefine54 Value='{72}'/><fchrVIPCusDefine55 Value='{73}'/><fchrVIPCusDefine56 Value='{74}'/><fchrVIPCusDefine57 Value='{75}'/><fchrVIPCusDefine58 Value='{76}'/><fchrVIPCusDefine59 Value='{77}'/><fchrVIPCusDefine60 Value='{78}'/><fchrVIPCode Value='{79}'/><fchrElectVipID Value='{80}'/><fchrWXCode Value='{81}'/><fdtmEnd Value='{82}'/><fchrElectVipName Value='{83}'/><fdtmElectCount Value='{84}'/><fintAllOrg Value='-1'/></Row></Head></Data></RefData></Service>",
                                        EscapeArgs(Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrvipconsumerid"]),
                                        Tools.GetStringSysPara("AccountId"),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarconsumername"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarsex"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fdtmbirthday"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCardClassID"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fintBirthdayYear"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fintBirthdayMonth"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fintBirthdayDay"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarcertificatetype"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarcertificatecode"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarphone"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarmobilephone"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnaremail"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnaraddress"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fnarpostalcode"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fdtmApplyTime"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrTransactor"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrDigStore"]),

                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine1"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine2"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine3"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine4"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine5"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine6"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine7"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine8"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine9"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine10"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine11"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine12"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine13"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine14"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine15"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine16"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine17"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine18"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine19"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine20"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine21"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine22"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine23"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine24"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine25"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine26"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine27"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine28"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine29"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine30"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine31"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine32"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine33"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine34"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine35"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine36"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine37"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine38"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine39"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine40"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine41"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine42"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine43"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine44"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine45"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine46"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine47"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine48"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine49"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine50"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine51"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine52"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine53"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine54"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine55"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine56"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine57"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine58"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine59"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCusDefine60"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrVIPCode"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrElectVipID"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrWXCode"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fdtmEnd"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fchrElectVipName"]),
                                        Tools.GetStringColumnValue(dtDetail.Rows[0]["fdtmElectCount"]))

                                        );
            // Appended after </Filter> so the Service element follows the filter inside the same
            // DRPServices root.
            xmlString.Append(_xmlSend);
            xmlString.Append("</DRPServices>");

            // The result is one string with no line breaks, since every piece is appended without
            // separators.
            return xmlString.ToString();
        }

        /// <summary>
        /// Turns each value into an escaped string. The returned array has the same length and
        /// order as the input, and because it is an object[], string.Format takes it as its whole
        /// params list, so escaped value i fills placeholder {i}.
        /// </summary>
        private static object[] EscapeArgs(params object[] values)
        {
            object[] escaped = new object[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                // Convert.ToString maps null to "" before escaping; SecurityElement.Escape then
                // replaces < > " ' & with entities, e.g. O'Neil & Co becomes O&apos;Neil &amp; Co.
                // This matters because the template's attributes are single-quoted.
                escaped[i] = SecurityElement.Escape(Convert.ToString(values[i]));
            }
            return escaped;
        }
    }
}
