/*
 * Loads a VIP customer's record and shows it in the VIP panel of the retail form, in either
 * offline or online mode. The FormRetail property must be set first, because the setter takes the
 * form's XML layout into baseInfoXml. Init then calls VIPData, which runs one batched query and
 * returns the consumer row, the user-defined field list, the operator's right to edit VIP accounts
 * and whether the VIP belongs to this store. IniInfo and SetVipCustomer then walk the XML field
 * layout and format each displayed field. They also decrypt fields of VIPs from other stores and
 * write the results into the form's labels and presell voucher.
 */
namespace UFIDA.Retail.RetailReceipt
{
    using System;
    using System.Text;
    using System.Windows.Forms;
    using System.Data;
    using System.Xml;
    using System.Collections;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Business.Common;

    public class VipOperate
    {
        private Hashtable objHash = new Hashtable();
        /// <summary>
        /// Replaced by the form's XMLDocm whenever FormRetail is assigned. Its layout nodes drive
        /// both IniInfo and SetVipCustomer.
        /// </summary>
        public XmlDocument baseInfoXml = new XmlDocument();
        private FormRetail objFormRetail;
        private string vipID = "";
        /// <summary>
        /// Card number shown on the VIP panel. VIPData overwrites it with the consumer's card
        /// numbers when those are not empty.
        /// </summary>
        private string vipCode = "";
        public VipOperate()
        {

        }

        /// <summary>
        /// Must be assigned before Init, because the setter also swaps baseInfoXml for the form's
        /// XML document and every later step reads both.
        /// </summary>
        public FormRetail FormRetail
		{
            get { return this.objFormRetail; }
            set 
            {
                this.objFormRetail = value;
                this.baseInfoXml = this.objFormRetail.XMLDocm;
            }
        }
        public string VipID
        {
            get { return this.vipID ; }
            set { this.vipID = value; }
        }
        
		public string VipCode
		{
			get { return vipCode; }
			set { vipCode = value; }
		}
        /// <summary>
        /// Static and shared by all instances. When true, VIPData copies the consumer row from
        /// dsVipInfo instead of using the queried row.
        /// </summary>
        public static bool VipOnLine = false;
        /// <summary>
        /// Read only when VipOnLine is true. Its first table must then hold at least one row,
        /// because VIPData reads row 0 without checking.
        /// </summary>
        public static DataSet dsVipInfo = new DataSet();

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, for example
        /// O'Neil becomes O''Neil. Null is passed through, and String.Format then renders it as
        /// empty.
        /// </summary>
        private static string SqlEscape(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 判断是否是本门店的VIP
        /// </summary>
        /// <returns></returns>
        private bool IsOwnerStore()
        {
            String sql = "";
            int iinfo = 0;
            bool ischoice = false;
            sql = String.Format("select count(*) from VIPConsumer WITH(NOLOCK)  where fchrStoreid in( select fchrStoredefineId from  dbo.StoreDefine WITH(NOLOCK) ) and fchrvipconsumerid in (select fchrvipconsumerid from dbo.VipCodeCollate WITH(NOLOCK) where fchrvipcode='{0}')", SqlEscape(this.vipCode));
            iinfo = Convert.ToInt32(UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql));
            if (iinfo > 0)
            {
                ischoice = true;
            }
            else
            {
                ischoice = false;
            }
            return ischoice;
        }

        /// <summary>
        /// Returns the text unchanged for the VIP's own store. Otherwise it tries a DES decryption
        /// through the utility helper.
        /// </summary>
        private string DataDecrypt(string password,bool isOwnerStore)
        {
            //非本门店的则需要解密，要不会出现乱码
            string passwords = password;
            if (isOwnerStore)
            {
                return passwords;
            }
            
            try
            {

                passwords = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(password);
            }
            catch
            {
                // Any exception from the decryption falls back to the original text, so an
                // unencrypted value still displays.
                passwords = password;
            }
            return passwords;
        }
        
        /// <summary>
        /// 按系统参数格式化数字
        /// </summary>
        /// <param name="format"></param>
        /// <returns></returns>
        public string SysFormat(string format)
        {
            // Each one-letter code maps to the matching system format: money, price, quantity,
            // date-time or date. The comparison is case-sensitive, and any other string is
            // returned as is and used directly as a .NET format string.
            if (format.Equals("M"))
            {
                return SysPara.FormatMoney();
            }
            if (format.Equals("P"))
            {
                return SysPara.FormatPrice();
            }
            if (format.Equals("Q"))
            {
                return SysPara.FormatQuantity();
            }
            if (format.Equals("T"))
            {
                return SysPara.FormatDateTime();
            }
            if (format.Equals("D"))
            {
                return SysPara.FormatDate();
            }
            return format;
        }

        

        /// <summary>
        /// 获取基础Vip信息
        /// </summary>
        /// <param name="isOwnerStore"></param>
        /// <returns></returns>
        private DataSet VIPData(ref  String vipBalance, ref String VIPBalanceCode, ref bool isOwnerStore, ref bool isModify)
        {
            // Builds four statements that run as one batch. Table 0 is the consumer row with its
            // store name, and table 1 is the used user-defined VIP fields in fchruid order. Table
            // 2 counts the operator's Authority rows for menu RM0200, and table 3 counts this
            // consumer among the stores in StoreDefine.
            StringBuilder stb = new StringBuilder();
            //为了得出门店名称
            stb.AppendFormat("select top 1  ViewVipConsumerList.*,ShipmentStoreDefine.fchrStoreName from ViewVipConsumerList WITH(NOLOCK) LEFT JOIN ShipmentStoreDefine WITH(NOLOCK) ON ViewVipConsumerList.fchrStoreID = ShipmentStoreDefine.fchrStoreDefineID  where fchrvipconsumerid ='{0}'", SqlEscape(this.VipID));
            stb.Append(" select fchrDicDbName,ftinDecimalDigits,fchrItem from RMUserDefBase WITH(NOLOCK)  where fchrClass='VIP客户' ");
            stb.Append(" and fbitUsed='1' order by fchruid;");
            //是否有VIP账户修改权限
            stb.AppendFormat("select count(fintAutoid) from  Authority WITH(NOLOCK)  where  fchrid='{0}' ", SqlEscape(SysPara.GetString("操作员ID")));
            stb.Append(" and fchrmenuname in(select fchrmenuname from  Menu WITH(NOLOCK)  where fchrmenuname='RM0200');");
            stb.AppendFormat(" select count(*) from VIPConsumer WITH(NOLOCK)  where fchrStoreid in( select fchrStoredefineId from  dbo.StoreDefine WITH(NOLOCK) ) and fchrvipconsumerid ='{0}' ", SqlEscape(this.VipID));
            // The result tables come back in statement order, so the later index lookups depend on
            // the order of the appends above.
            DataSet dsVIP = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, stb.ToString());
            DataTable dtVip;
            string vipCards = "";
            double pointBlotance = 0;
            // In offline mode the database row is used. No row means no such VIP, and the null
            // return makes Init stop.
            if (!VipOnLine)
            {
                dtVip = dsVIP.Tables[0];
                if (dtVip.Rows.Count == 0)
                {
                    return null;
                }

                //取VIP卡号信息
                string sql = string.Format(@"SELECT Vipconsumer.fchrvipconsumerid,fchrVipCards,Vipconsumer.fnarconsumername FROM Vipconsumer WITH(NOLOCK)   WHERE fchrvipconsumerid='{0}'", SqlEscape(this.VipID));
                DataTable dt = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    vipCards = Tools.GetStringColumnValue(dt.Rows[0]["fchrVipCards"]);
                }

                if (dtVip.Rows.Count > 0)
                {
                    pointBlotance = Tools.GetDblColumnValue(dtVip.Rows[0]["flotPointBalance"]);
                    // The rounded point value is later read back by IniInfo from
                    // ModelDisInfo.VipPoint to fill the points label.
                    this.FormRetail.ModelDisInfo.VipPoint = pointBlotance;
                }


                // isOwnerStore is true only when the consumer's store is listed in StoreDefine. If
                // table 3 had no row, the caller's value would stay.
                if (dsVIP.Tables[3].Rows.Count > 0)
                {
                    if (Tools.GetIntColumnValue(dsVIP.Tables[3].Rows[0][0]) > 0)
                    {
                        isOwnerStore = true;
                    }
                    else
                    {
                        isOwnerStore = false;
                    }
                }
            }
            else
            {
                // In online mode table 0 is emptied and rebuilt from dsVipInfo's first table,
                // keeping its column names and types. Tables 1 to 3 still come from the database,
                // so later code sees the same layout in both modes.
                dsVIP.Tables[0].Columns.Clear();
                dsVIP.Tables[0].Rows.Clear();
                for (int i = 0; i < dsVipInfo.Tables[0].Columns.Count; i++)
                {
                    dsVIP.Tables[0].Columns.Add(dsVipInfo.Tables[0].Columns[i].ColumnName, dsVipInfo.Tables[0].Columns[i].DataType);
                }
                for (int j = 0; j < dsVipInfo.Tables[0].Rows.Count; j++)
                {
                    dsVIP.Tables[0].Rows.Add(dsVipInfo.Tables[0].Rows[j].ItemArray);
                }
                
                dtVip = dsVipInfo.Tables[0];
                vipCards = Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipCards"]);
                pointBlotance = Tools.GetDblColumnValue(dtVip.Rows[0]["flotPointBalance"]);
                // In online mode ownership is decided by comparing the consumer's store ID with
                // the StoreId system parameter.
                if (Tools.GetStringColumnValue(dtVip.Rows[0]["fchrStoreID"]) == Tools.GetStringSysPara("StoreId"))
                {
                    isOwnerStore = true;
                }
                else
                {
                    isOwnerStore = false;
                }
            }
            // The rounding uses the VIPPointDecimalDigits parameter. For example, 12.3456 with 2
            // digits becomes 12.35.
            pointBlotance = Math.Round(pointBlotance, Tools.GetIntSysPara("VIPPointDecimalDigits"));

            string VIPCards = vipCards;

            // vipBalance keeps only the formatted point text. VIPBalanceCode gains the card
            // numbers through a second resource format when cards exist.
            VIPBalanceCode = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0220, pointBlotance.ToString(SysPara.FormatVIPPoint()));
            vipBalance = VIPBalanceCode;
            if (!string.IsNullOrEmpty(VIPCards))
            {
                VIPBalanceCode = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0221, VIPBalanceCode, VIPCards);
                this.VipCode = VIPCards;
            }
            // Edit rights need both an authority row for RM0200 and a VIP of this store. Otherwise
            // isModify is false, even for an authorised operator.
            if (dsVIP.Tables[2].Rows.Count > 0)
            {
                if (Tools.GetIntColumnValue(dsVIP.Tables[2].Rows[0][0]) > 0&&isOwnerStore!=false)
                {
                    isModify = true;
                }
                else
                {
                    isModify = false;
                }
            }

            


            
            return dsVIP;
        }
        /// <summary>
        /// 初始化
        /// </summary>
        public void Init()
        {
            // Without a VIP ID nothing is queried and the panel is left as it was.
            if (string.IsNullOrEmpty(VipID) )
            {
                return;
            }
            bool isModify = false;
            bool isOwnerStore = false;
            String VIPBalanceCode = "";
            String vipBalance = "";
            // The four ref values start as false or empty and are filled by VIPData.
            DataSet dsVip = VIPData(ref vipBalance, ref VIPBalanceCode, ref isOwnerStore, ref isModify);
            if (dsVip == null || dsVip.Tables.Count == 0)
            {
                return;
            }

            DataTable objVipConsumer = dsVip.Tables[0];
            DataTable objVipUserDef = dsVip.Tables[1];
            // IniInfo returns false when the layout turns detailed VIP display off. In that case
            // the panel stays hidden and no tooltips are set.
            if (!IniInfo(objVipConsumer, objVipUserDef, isOwnerStore, isModify, VIPBalanceCode, vipBalance))
            {
                return;
            }
            IniNote();
            
            // After the panel is shown, the grid line count is taken as (grid height − 66) / 39.
            // For example, a height of 300 gives 234 / 39 = 6 lines.
            objFormRetail.PanelVipInfo.Visible = true;

            //计算会员信息面板的行数
            objFormRetail.GridViewLineCount = Convert.ToInt32((objFormRetail.myGridView.Height - 66) / 39);

            //vip信息面板添加tooltip提示
            objFormRetail.vipCardCodeLab.ToolTips = objFormRetail.vipCardCodeLab.Caption + objFormRetail.vipCardCodeLab.Value;
            // Each tooltip joins the label caption with its current value, so it reflects what
            // SetVipCustomer just wrote.
            objFormRetail.VIPCustNameLab.ToolTips = objFormRetail.VIPCustNameLab.Caption + objFormRetail.VIPCustNameLab.Value;
            objFormRetail.VIPLevel.ToolTips = objFormRetail.VIPLevel.Caption + objFormRetail.VIPLevel.Value;
            objFormRetail.VIPPoint.ToolTips = objFormRetail.VIPPoint.Caption + objFormRetail.VIPPoint.Value;
        }


        
        /// <summary>
        /// 初始化基础信息
        /// </summary>
        private bool IniInfo(DataTable objVipConsumer, DataTable objVipUserDef, bool isOwnerStore, bool isModify,String VIPBalanceCode,string vipBalance)
        {

            // The 是否显示祥细 attribute on the VIP discount node decides whether detailed VIP
            // information is shown at all.
            XmlNode basenode = this.baseInfoXml.SelectSingleNode("Root/折扣/VIP折扣");
            bool istrue = Tools.GetBoolAttribute(basenode as XmlElement, "是否显示祥细");
            if (!istrue)
            {
                // On a touch panel the VIP panel is not hidden here. The method still returns
                // false, so Init skips the rest.
                if (!Tools.GetBoolSysPara("IsTouchPanel"))
                {
                    objFormRetail.PanelVipInfo.Visible = false;
                }
                return false;
            }
            string Caption = "";
            string DecimalDigits = "";
            string VIPConsumerName = "";
            // Fills the level and name labels and the presell voucher fields as side effects. The
            // three text outputs are collected into locals.
            SetVipCustomer(objVipConsumer, objVipUserDef, isOwnerStore,ref Caption,ref DecimalDigits,ref VIPConsumerName);
            // vipCode may by now hold the card numbers that VIPData copied in.
            objFormRetail.vipCardCodeLab.Value = vipCode;

            // Uses the point value that VIPData stored in offline mode, formatted with the VIP
            // point format.
            objFormRetail.VIPPoint.Value = this.FormRetail.ModelDisInfo.VipPoint.ToString(SysPara.FormatVIPPoint());

                return true;

        }
        /// <summary>
        /// 初始化备注
        /// </summary>
        private void IniNote()
        {
        }

        public void IniConsumeList()
        {
        }
        /// <summary>
        /// 十进制转换为Format 格式
        /// </summary>
        /// <param name="decimalDigits"></param>
        /// <returns></returns>
        private string DecimalToFormat(string decimalDigits)
        {
            //如果decimalDigits 为空，传入的DecimalDigits是""不会为null
            if (decimalDigits == null || decimalDigits == "")
            {
                return "#0";
            }
            // Builds a fixed-decimal pattern from the digit count. For example, "3" gives
            // "#0.000", and "0" gives "#0." with no zeros. A non-numeric string makes
            // Convert.ToInt32 throw.
            string format = "#0.";
            int intDeciamls = Convert.ToInt32(decimalDigits);
            for (int i = 0; i < intDeciamls; i++)
            {
                format += "0";
            }
            return format;
        }
        /// <summary>
        /// Leaves the value unchanged when the value or the format is empty, or when the type is
        /// neither datetime nor decimal. For example, "12.5" as decimal with "#0.00" becomes
        /// "12.50".
        /// </summary>
        private string SetValue(string cellValue, string format, string dataType)
        {
            if (cellValue.Equals(""))
            {
                return cellValue;
            }
            if (format.Equals(""))
            {
                return cellValue;
            }
            dataType = dataType.ToLower();
            switch (dataType)
            {
                case "datetime":
                    cellValue = Tools.GetDateTime(cellValue).ToString(format);
                    break;
                case "decimal":
                    cellValue = Tools.GetDblColumnValue(cellValue).ToString(format);
                    break;
            }
            return cellValue;
        }
        /// <summary>
        /// Each child of /Root/VipConsumer/BaseInfo describes one field through its Caption,
        /// IsDisplay, MappingName, Format and DataType attributes. Displayed non-empty values are
        /// collected as caption［value］ pairs into a base text and a user-defined text.
        /// </summary>
        private void SetVipCustomer(DataTable objVipConsumer, DataTable objVipUserDef, bool isOwnerStore, ref string vipBaseInfo, ref string vipDefine, ref string vipConsumerName)
        {
         
            XmlNode infoNode;
            infoNode = baseInfoXml.SelectSingleNode("/Root/VipConsumer/BaseInfo");
            XmlElement element = null;
            bool isDisplay = false;
            bool IsUserDef = false;
            string caption;
            string defCaption;
            string mappingName;
            string cellValue;
            string format;
            string dataType;
            string decimalDigits;
            StringBuilder builderInfo = new StringBuilder();
            StringBuilder builderDefine=new StringBuilder();
            for (int i = 0; i < infoNode.ChildNodes.Count; i++)
            {
                element = infoNode.ChildNodes[i] as XmlElement;
                caption = Tools.GetStringAttribute(element, "Caption");
                isDisplay = Tools.GetBoolAttribute(element, "IsDisplay");
                // With VIPInfoOnlyDigStore on, contact fields of VIPs from other stores are
                // hidden. The test is a substring search of the caption in the joined contact
                // label text, so any caption that is part of that text is hidden too.
                if (SysPara.GetBoolean("VIPInfoOnlyDigStore"))
                {
                    if (Tools.GetStringColumnValue(objVipConsumer.Rows[0]["fchrStoreID"]) != Tools.GetStringSysPara("StoreId")
                        && "固定电话移动电话电子邮箱邮政编码通信地址".IndexOf(caption) != -1)
                        isDisplay = false;
                }
                mappingName = Tools.GetStringAttribute(element, "MappingName");
                mappingName = mappingName.ToLower();
                format = SysFormat(Tools.GetStringAttribute(element, "Format"));
                dataType = Tools.GetStringAttribute(element, "DataType");
                dataType = dataType.ToLower();
                //自定义数据项
                if (mappingName.Contains("fchrvipcusdefine"))
                {
                    decimalDigits = "";
                    IsUserDef = false;
                    defCaption = "";
                    SetDefInfo(objVipUserDef, ref mappingName,ref decimalDigits,ref defCaption, ref IsUserDef);
                    if (!IsUserDef)
                    {
                        continue;
                    }
                    // A field hidden in the layout but used in the user-defined list is still
                    // shown, under the caption from the user-defined list.
                    if (IsUserDef && !isDisplay)
                    {
                        caption = defCaption;
                    }
                    isDisplay = IsUserDef;
                    // For a user-defined decimal, the configured digit count replaces the layout
                    // format. For example, "2" gives "#0.00".
                    if (dataType.Equals("decimal") && !decimalDigits.Equals(""))
                    {
                        format = DecimalToFormat(decimalDigits);
                    }
                    
                }
                // The value is read from row 0 only when the consumer table has a column with this
                // lowercased mapping name.
                if ( isDisplay && objVipConsumer.Columns.Contains(mappingName))
                {
                    cellValue = Tools.GetStringColumnValue(objVipConsumer.Rows[0][mappingName]);
                    if (!cellValue.Equals(""))
                    {
                        if (mappingName.Equals("fchrvipcardclassname"))
                        {
                            // The level and name labels receive the decrypted raw text before
                            // SetValue formats it.
                            objFormRetail.VIPLevel.Value = DataDecrypt(cellValue,isOwnerStore);
                            
                        }
                        if (mappingName.Equals("fnarconsumername"))
                        {
                            objFormRetail.VIPCustNameLab.Value = DataDecrypt(cellValue,isOwnerStore);
                        }
                        if (mappingName.Equals("fnarphone") || mappingName.Equals("fnarmobilephone") || mappingName.Equals("fnaremail") || mappingName.Equals("fnaraddress") || mappingName.Equals("fnarpostalcode"))
                        {
                            cellValue=DataDecrypt(cellValue,isOwnerStore);
                            // In presell states 1 and 2 the VIP address fills the delivery address
                            // only when that address is empty or its type is already 1. An address
                            // entered with another type is kept.
                            if (this.objFormRetail.ItemData.PresellState == 1 || this.objFormRetail.ItemData.PresellState == 2)
                            {
                                if (mappingName.Equals("fnaraddress"))
                                {
                                    if (this.objFormRetail.ModelRetailVouch.DELIVERADD == null || this.objFormRetail.ModelRetailVouch.DELIVERADD.Equals("") || this.objFormRetail.ModelRetailVouch.PreSellDeliverType == 1)
                                    {
                                        this.objFormRetail.ModelRetailVouch.DELIVERADD = cellValue;
                                        this.objFormRetail.ModelRetailVouch.PreSellDeliverType = 1;
                                    }
                                }
                            }
                        }
                        cellValue = SetValue(cellValue, format, dataType);  //按格式显示
                        // In the same presell states, the customer name fills CUSPERSON under the
                        // same empty-or-type-1 rule, and its type is then marked 1.
                        if (this.objFormRetail.ItemData.PresellState == 1 || this.objFormRetail.ItemData.PresellState == 2)
                        {
                            if (mappingName.Equals("fnarconsumername"))
                            {
                                if (this.objFormRetail.ModelRetailVouch.CUSPERSON == null || this.objFormRetail.ModelRetailVouch.CUSPERSON.Equals("") || this.objFormRetail.ModelRetailVouch.PreSellCusPersonType == 1)
                                {
                                    this.objFormRetail.ModelRetailVouch.CUSPERSON = cellValue;
                                    this.objFormRetail.ModelRetailVouch.PreSellCusPersonType = 1;
                                }
                            }
                        }
                        if(mappingName.Contains("fnarconsumername"))
                        {
                            vipConsumerName = string.Format("{0}［{1}］ ", caption, cellValue);
                        }
                        // The same entry format goes to the user-defined text or to the base text,
                        // depending on whether the mapping name contains fchrvipcusdefine.
                        if (mappingName.Contains("fchrvipcusdefine"))
                        {
                            builderDefine.AppendFormat("{0}［{1}］， ", caption, cellValue);
                        }
                        else
                        {
                            builderInfo.AppendFormat("{0}［{1}］， ", caption, cellValue);
                        }
                    }
                }
            }
            // TrimEnd removes any trailing run of '，' and space characters. For example, "A［1］，
            // B［2］， " becomes "A［1］， B［2］".
            vipBaseInfo = builderInfo.ToString().TrimEnd("， ".ToCharArray());
            vipDefine = builderDefine.ToString().TrimEnd("， ".ToCharArray());
        }

        /// <summary>
        /// Matches the mapping name against the lowercased fchrDicDbName values and stops at the
        /// first match. If nothing matches, all ref values stay as the caller set them, so the
        /// field is skipped.
        /// </summary>
        private void SetDefInfo(DataTable objTVipDef,ref string mappingName,ref string decimalDigits,ref string caption,ref bool isDiplay)
        {
            if (!mappingName.Contains("fchrvipcusdefine"))
            {
                return;
            }
            string dicDbName = "";
            for (int i = 0; i < objTVipDef.Rows.Count; i++)
            {
                dicDbName = Tools.GetStringColumnValue(objTVipDef.Rows[i]["fchrDicDbName"]).ToLower();
                if (mappingName.Equals(dicDbName))
                {
                    // A matching fchrvipcusdefine1, for example, becomes fchrvipcusdefine1name, so
                    // the name column is read instead of the code column.
                    mappingName = mappingName+"name";
                    decimalDigits = Tools.GetStringColumnValue(objTVipDef.Rows[i]["ftinDecimalDigits"]);
                    caption = Tools.GetStringColumnValue(objTVipDef.Rows[i]["fchrItem"]);
                    isDiplay = true;
                    break;
                }
            }

        }
    }
}
