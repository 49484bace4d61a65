/*
 * Holds the per-receipt discount state of the retail front end, mostly inside an XML discount
 * node. That node's named children (折扣卡, VIP折扣, 现场折扣, 促销组合, 促销活动, 抹零折扣) carry the settings as
 * string attributes. All access to those settings goes through GetDisNodeAttributeValue and
 * SetDisNodeAttributeValue, so DisXmlNode must be assigned before any member that touches the node
 * is used. CreateNewMdlDisInfo clears the node and the plain fields for a new sale. ResumeReceipt
 * instead refills them from a held retail voucher, then queries the promotion table to decide
 * whether a discount card is still allowed.
 */
using System;
using System.Xml;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Data;

namespace UFIDA.Retail.Discount
{
    public class ModelDiscountInfo
    {
        /// <summary>
        /// Stored-value card fields are public and have no property wrapper; CreateNewMdlDisInfo
        /// resets all six to empty or zero.
        /// </summary>
        public string cashCode;
        public string cashCodeTopGatheringMoney;
        public double cashCodeBeforeMoney;
        public double cashCodeBeforeDisMoney;
        public string cashCodeMobilePhone;
        public string cashCodeMemo;

        /// <summary>
        /// Cleared by CreateNewMdlDisInfo together with the WeChat identifiers below.
        /// </summary>
        string vipMobilePhone;  //现场注册和签到VIP方法中会用到
        public string VIPMobilePhone
        {
            set { vipMobilePhone = value; }
            get { return vipMobilePhone; }
        }
        string openID;//微微点点功能
        public string OpenID
        {
            set { openID = value; }
            get { return openID; }
        }
        string wechatID;//微微点点功能
        public string WechatID
        {
            set { wechatID = value; }
            get { return wechatID; }
        }
        /// <summary>
        /// Reset to false by CreateNewMdlDisInfo.
        /// </summary>
        bool isSaving = false;
        public bool IsSaving
        {
            set { isSaving = value; }
            get { return isSaving; }
        }

        //2008-11-08         ,CES01-00191  增加判断是否促销
        bool isExecPromotion;
        public bool IsExecPromotion
        {
            set { isExecPromotion = value; }
            get { return isExecPromotion; }
        }

        string callNameAction = "";
        public string CallNameAction
        {
            set { callNameAction = value; }
            get { return callNameAction; }
        }

        string strVIPCardClassID = "";
        public string VIPCardClassID
        {
            get { return strVIPCardClassID; }
            set { strVIPCardClassID = value; }
        }
        /// <summary>
        /// Filled by ResumeReceipt from the VIPCardClass table and cleared by CreateNewMdlDisInfo.
        /// </summary>
        string strVIPPointPayRuleID = "";
        public string VIPPointPayRuleID
        {
            get { return strVIPPointPayRuleID; }
            set { strVIPPointPayRuleID = value; }
        }

        /// <summary>
        /// Set by ResumeReceipt from the voucher's vipConsumerID and cleared by
        /// CreateNewMdlDisInfo.
        /// </summary>
        string strConsumerID = "";    //2008-12-1   增加积分部门消费方法
        public string VipConsumerID
        {
            get { return strConsumerID; }
            set { strConsumerID = value; }
        }

        //2008-11-08         折扣信息列表
        private string fchrDiscountName = "";
        private string fchrGiftDiscount = "";

        /// <summary>
        /// Defaults to true. ResumeReceipt recomputes it from the promotion table, and
        /// CreateNewMdlDisInfo sets it back to true.
        /// </summary>
        private bool fbitAllowDiscountCard = true;     //2008-11-11修改:不能为空

        /// <summary>
        /// Starts at 100, the same rate the node resets write for 折扣率 when a discount is switched
        /// off; exposed as OldDiscountRate.
        /// </summary>
        private double dVipDiscountRate = 100;     //VIP卡折扣率

        //2009年5月16日 添加挂欠客户信息
        string strVipCodeFromOweCustomer = "";
        /// <summary>
        /// Neither owe-customer field is reset by CreateNewMdlDisInfo.
        /// </summary>
        string strVipIDFromOweCustomer = "";

        //2011年02月22日 积分信息
        double dPoint = -1;

        /// <summary>
        /// 一些状态初始化
        /// </summary>
        public ModelDiscountInfo()
        {

        }

        #region 折扣属性
        /// <summary>
        /// Root against which every Get/Set path is resolved. It is null until DisXmlNode is
        /// assigned, and every node accessor dereferences it.
        /// </summary>
        private XmlNode xmlDisNodeInfo;
        /// <summary>
        /// 折扣节点
        /// </summary>
        public XmlNode DisXmlNode
        {
            get { return xmlDisNodeInfo; } 
            set { xmlDisNodeInfo = value; }
        }

        /// <summary>
        /// 折扣名称
        /// </summary>
        public string DiscountName
        {
            get { return fchrDiscountName; }
            set { fchrDiscountName = value; }
        }

        /// <summary>
        /// 是否赠品，优惠说明
        /// </summary>
        public string GiftDiscount
        {
            get { return fchrGiftDiscount; }
            set { fchrGiftDiscount = value; }
        }

        /// <summary>
        /// 设置折扣信息节点
        /// </summary>
        /// <param name="strNodeName"></param>
        /// <param name="strAttributeName"></param>
        /// <param name="strValue"></param>
        /// <returns></returns>
        public bool SetDisNodeAttributeValue(string strNodeName, string strAttributeName, string strValue)
        { 
            // The path is evaluated relative to the discount node and the result cast to
            // XmlElement. If no child matches, the cast yields null and SetAttribute throws;
            // existing attributes are overwritten and missing ones created. The return value is
            // true on every path that does not throw.
            XmlElement XmlElementTmp = (XmlElement)xmlDisNodeInfo.SelectSingleNode(strNodeName);
            XmlElementTmp.SetAttribute(strAttributeName, strValue);
            return true;
        }
        
        /// <summary>
        /// 获取折扣信息节点
        /// </summary>
        /// <param name="strNodeName"></param>
        /// <param name="strAttributeName"></param>
        /// <returns></returns>
        public object GetDisNodeAttributeValue(string strNodeName, string strAttributeName)
        {           
            // A missing attribute yields "" instead of null, so callers can call ToString or
            // IsNullOrEmpty on the result. A missing child node still throws, because
            // SelectSingleNode returns null.
            if (xmlDisNodeInfo.SelectSingleNode(strNodeName).Attributes[strAttributeName] != null)
            {
                return xmlDisNodeInfo.SelectSingleNode(strNodeName).Attributes[strAttributeName].Value;
            }
            else
            {
                return "";
            }
        }

        
        /// <summary>
        /// 折扣森林中查找结点strNodeName,结点名是唯一的
        /// </summary>
        /// <param name="XmlNodeInfo"></param>
        /// <param name="strNodeName"></param>
        /// <returns></returns>
        public XmlNode NodeLocalizer(XmlNode XmlNodeInfo, string strNodeName)
        {
            // Depth-first search. Each child is checked by name before its own subtree is
            // searched, so the first match in document order is returned, and null only after the
            // whole subtree is exhausted.
            XmlNodeList XmlChildNodeS = XmlNodeInfo.ChildNodes;
            // The foreach casts every child to XmlElement, so the subtree must contain element
            // children only; a text or comment child raises InvalidCastException.
            foreach (XmlElement XmlChildElementTmp in XmlChildNodeS)
            {
                XmlNode xmlNodeTmp = XmlChildElementTmp;
                if (strNodeName.Equals(XmlChildElementTmp.Name))
                {
                    return xmlNodeTmp;
                }
                else
                {
                    XmlNode xmlNodeFound = NodeLocalizer(xmlNodeTmp, strNodeName);
                    if (xmlNodeFound != null)
                    {
                        return xmlNodeFound;
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// 重挂单之后恢复折扣
        /// </summary>
        /// <param name="objMdlRetailVouch"></param>
        public void ResumeReceipt(ModelRetailVouch objMdlRetailVouch)
        {
            // Closes the VIP information window before the restored state replaces what it showed.
            if (this.frmVIPDisplay != null)
            {
                this.frmVIPDisplay.Close();
            }
            // A non-empty card code restores the voucher's rate, code and number. Otherwise the
            // card group goes back to rate 100.00, disabled and empty.
            if (!objMdlRetailVouch.DiscountCardCode.Trim().Equals(""))
            {
                this.SetDisNodeAttributeValue("折扣卡", "折扣率", objMdlRetailVouch.DiscountCardRate.ToString());
                this.SetDisNodeAttributeValue("折扣卡", "折扣卡号", objMdlRetailVouch.DiscountCardCode);
                this.SetDisNodeAttributeValue("折扣卡", "折扣状态", "True");
                this.SetDisNodeAttributeValue("折扣卡", "折扣卡卡号", objMdlRetailVouch.DiscountCardNo);
            }
            else
            {
                this.SetDisNodeAttributeValue("折扣卡", "折扣率", "100.00");
                this.SetDisNodeAttributeValue("折扣卡", "折扣卡号", "");
                this.SetDisNodeAttributeValue("折扣卡", "折扣状态", "False");
                this.SetDisNodeAttributeValue("折扣卡", "折扣卡卡号", "");
            }
            // A consumer ID on the voucher means a VIP was attached, so the card number, level,
            // class and consumer IDs are restored to both the node and the plain fields.
            if (!objMdlRetailVouch.vipConsumerID.Trim().Equals(""))
            {
                this.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", objMdlRetailVouch.vipConsumerID);
                this.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", objMdlRetailVouch.VIPCardClassID);
                this.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", objMdlRetailVouch.VipCardCode);
                this.SetDisNodeAttributeValue("VIP折扣", "VIP等级", objMdlRetailVouch.VipLevel.ToString());
                if (!string.IsNullOrEmpty(objMdlRetailVouch.VIPCardClassID))
                {
                    // 折扣等级 is looked up only when the class ID is non-empty, otherwise the
                    // attribute keeps whatever value it had.
                    this.SetDisNodeAttributeValue("VIP折扣", "折扣等级", DiscountData.GetVIPCardTypeIDByCardClass(objMdlRetailVouch.VIPCardClassID));
                }
                this.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "True");
                this.VIPCardClassID = objMdlRetailVouch.VIPCardClassID;
                this.VipConsumerID = objMdlRetailVouch.vipConsumerID;
                if (!string.IsNullOrEmpty(this.VIPCardClassID))
                {
                    // Single quotes in the class ID are doubled so the value stays inside the SQL
                    // string literal.
                    string sqlstrVIPPointPayRuleID =
                        "select VIPCardClass.fchrVIPPointPayRuleID from VIPCardClass WITH(NOLOCK) where fchrVIPCardClassID='" + this.VIPCardClassID.Replace("'", "''") + "'";
                    object objVIPPointPayRuleID =
                        SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, sqlstrVIPPointPayRuleID);
                    // A null scalar (no matching class row) leaves VIPPointPayRuleID at its
                    // previous value.
                    if (objVIPPointPayRuleID != null)
                        this.VIPPointPayRuleID = objVIPPointPayRuleID.ToString();
                }
            }
            else
            {
                // Only the card number, level, grade and state are cleared here; the VipConsumerID
                // and VipCardClassID attributes keep their values.
                this.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", "");
                this.SetDisNodeAttributeValue("VIP折扣", "VIP等级", "0");
                this.SetDisNodeAttributeValue("VIP折扣", "折扣等级", "");
                this.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "False");
            }
            // A held voucher with a promotion switches 是执行判断 to False, so promotion handlers grant
            // rather than only judge. 活动ID comes from PromotionPloyIDList, not from
            // PromotionPloyID.
            if (!objMdlRetailVouch.PromotionPloyID.Equals(""))
            {
                this.SetDisNodeAttributeValue("促销活动", "VIP参与规则", "");
                this.SetDisNodeAttributeValue("促销活动", "方案ID", "");
                this.SetDisNodeAttributeValue("促销活动", "活动ID", objMdlRetailVouch.PromotionPloyIDList);
                this.SetDisNodeAttributeValue("促销活动", "是执行判断", "False");
                this.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");
            }
            else
            {
                this.SetDisNodeAttributeValue("促销活动", "VIP参与规则", "");
                this.SetDisNodeAttributeValue("促销活动", "方案ID", "");
                this.SetDisNodeAttributeValue("促销活动", "活动ID", "");
                this.SetDisNodeAttributeValue("促销活动", "是执行判断", "True");
                this.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");
            }


            // The rounding (抹零) group is reset the same way whether or not the voucher carried
            // discounts.
            this.SetDisNodeAttributeValue("抹零折扣", "抹零的单位", "");
            this.SetDisNodeAttributeValue("抹零折扣", "舍入规则", "");
            this.SetDisNodeAttributeValue("抹零折扣", "是整单抹零", "True");
            this.SetDisNodeAttributeValue("抹零折扣", "折扣状态", "False");

            // Run last, after the node is restored; it depends only on the voucher's
            // PromotionPloyID.
            this.fbitAllowDiscountCard = this.GetAllowDiscountCard(objMdlRetailVouch);
        }
        /// <summary>
        /// 挂单后恢复时，判断是否允许收取了费用:数据包已经去掉该属性
        /// </summary>
        /// <param name="objMdlRetailVouch"></param>
        /// <returns></returns>
        public bool GetAllowDiscountCard(ModelRetailVouch objMdlRetailVouch)
        {
            // False is returned when the voucher is null, has no promotion ID, or the query
            // throws, since the catch swallows the exception.
            bool blResult = false;
            try
            {
                if (objMdlRetailVouch != null && !String.IsNullOrEmpty(objMdlRetailVouch.PromotionPloyID))
                {
                    string strPromotionPloyIDList = objMdlRetailVouch.PromotionPloyID;


                    // Example: "P1;P2" splits into two IDs and becomes 'P1','P2' for the IN list.
                    // A trailing ';' adds an empty '' entry.
                    string[] strRlue = strPromotionPloyIDList.Split(';');
                    string strWherePromotionPloyID = "";

                    for (int i = 0; i < strRlue.Length; i++)
                    {

                        if (strWherePromotionPloyID.Length != 0)
                        {

                            strWherePromotionPloyID = strWherePromotionPloyID + "," + "'" + strRlue[i].Replace("'", "''") + "'";

                        }
                        else
                        {

                            strWherePromotionPloyID = strWherePromotionPloyID + "'" + strRlue[i].Replace("'", "''") + "'";

                        }

                    }

                    string strSql = string.Format("SELECT 1 FROM PROMOTIONPLOY WHERE fchrPromotionPloyID IN ({0}) AND (fbitAllowDisCountCard=0 OR fbitAllowDisCountCard IS NULL)",strWherePromotionPloyID);
                    object o = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql);
                    // Any returned row means at least one listed promotion has
                    // fbitAllowDisCountCard 0 or NULL, which forbids the discount card. Only when
                    // no such row exists is the result true.
                    if (o != null && o != DBNull.Value)
                    {
                        blResult = false;
                    }
                    else
                    {
                        blResult = true;
                    }
                }
            }
            catch
            {
               
            }
            return blResult;
        }

        
        //是否已经执行了销售促销(收款台页面重建了前台折扣，CES01-00855，存在问题:促销方案在执行过程中，如果同是设置了'不可用折扣卡'，按F5把方案中的第一个方案挂单，然后按F8正常收款，正常收款窗口就会收不了折扣卡费用，提示折扣率为100%。 导致问题的主要原因)
        private bool blIsAlreadyExecuteSalesPromotion=false;
        public bool IsAlreadyExecuteSalesPromotion
        {
            set
            {
                blIsAlreadyExecuteSalesPromotion = value;
            }
            get
            {
                return blIsAlreadyExecuteSalesPromotion;
            }
        }

        /// <summary>
        /// Reads the system parameter on every access; nothing is cached.
        /// </summary>
        public bool IsSysSpecicalCanBeDiscount
        {
            get { return Tools.GetBoolColumnValue(Tools.GetStringSysPara("SpecicalCanBeDiscount")); }
        }

        //2008-12-01 用于显示VIP信息的窗口
        Form frmVIPDisplay = null;
        /// <summary>
        /// Closed by both ResumeReceipt and CreateNewMdlDisInfo when not null.
        /// </summary>
        public Form FrmVIPDisplay
        {
            get { return frmVIPDisplay; }
            set { frmVIPDisplay = value; }
        }

        #endregion

        #region 初始化折扣: 当计价或者清屏时首先调用该方法
        /// <summary>
        /// 创建新折扣
        /// </summary>
        /// <param name="isClearVip">是否取消VIP卡,true 表示取消，false 不取消</param>
        public void CreateNewMdlDisInfo(bool isClearVip)
        {
            // -1 is the same value the field starts with; VipPoint exposes it.
            this.dPoint = -1;
            if (this.frmVIPDisplay != null)
            {
                this.frmVIPDisplay.Close();
            }
            this.SetDisNodeAttributeValue("折扣卡", "折扣率", "100.00");
            this.SetDisNodeAttributeValue("折扣卡", "折扣卡号", "");
            this.SetDisNodeAttributeValue("折扣卡", "折扣状态", "False");
            this.SetDisNodeAttributeValue("折扣卡", "折扣卡卡号", "");
            // Without isClearVip the VIP group and the VIP-related plain fields such as
            // VIPCardClassID are still cleared further down; only the node's VIP attributes
            // survive.
            if (isClearVip)
            {
                this.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", "");
                this.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", "");
                this.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", "");

                this.SetDisNodeAttributeValue("VIP折扣", "VIP等级", "0");
                this.SetDisNodeAttributeValue("VIP折扣", "折扣等级", "");
                this.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "False");
                this.SetDisNodeAttributeValue("VIP折扣", "Vip生日年", "");
                this.SetDisNodeAttributeValue("VIP折扣", "Vip生日月", "");
                this.SetDisNodeAttributeValue("VIP折扣", "Vip生日日", "");
            }
            this.SetDisNodeAttributeValue("现场折扣", "折扣单价", "0.00");
            this.SetDisNodeAttributeValue("现场折扣", "折扣率", "100.00");
            this.SetDisNodeAttributeValue("现场折扣", "折扣授权人", "");
            this.SetDisNodeAttributeValue("现场折扣", "实销金额", "0.00");
            this.SetDisNodeAttributeValue("现场折扣", "折扣状态", "False");
            this.SetDisNodeAttributeValue("现场折扣", "是整单折扣", "False");
            this.SetDisNodeAttributeValue("现场折扣", "选择方式", "0");
            this.SetDisNodeAttributeValue("促销组合", "促销组合ID", "");
            this.SetDisNodeAttributeValue("促销组合", "是启用组合", "True");
            this.SetDisNodeAttributeValue("促销组合", "折扣状态", "False");
            this.SetDisNodeAttributeValue("促销组合", "撤消折扣", "False");
            // Unlike ResumeReceipt, this reset leaves 是执行判断 and VIP参与规则 on the 促销活动 node as they
            // were.
            this.SetDisNodeAttributeValue("促销活动", "方案ID", "");
            this.SetDisNodeAttributeValue("促销活动", "活动ID", "");
            this.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");
            this.SetDisNodeAttributeValue("促销活动", "活动名称", "");
            this.SetDisNodeAttributeValue("促销活动", "活动主题", "");
            this.SetDisNodeAttributeValue("促销活动", "活动主题", "");
            this.SetDisNodeAttributeValue("促销活动", "赠品", "False");
            this.SetDisNodeAttributeValue("促销活动", "赠券", "False");
            this.SetDisNodeAttributeValue("抹零折扣", "抹零的单位", "");
            this.SetDisNodeAttributeValue("抹零折扣", "舍入规则", "");
            this.SetDisNodeAttributeValue("抹零折扣", "是整单抹零", "True");
            this.SetDisNodeAttributeValue("抹零折扣", "折扣状态", "False");
            // Each backing field is cleared and then its property set to the same value; the
            // properties only assign, so both writes have one effect.
            this.fbitAllowDiscountCard = true;
            this.strVIPCardClassID = "";
            this.VIPCardClassID = "";
            this.strVIPPointPayRuleID = "";
            this.VIPPointPayRuleID = "";
            this.strConsumerID = "";
            this.VipConsumerID = "";

            //微微点点功能
            this.wechatID = "";
            this.WechatID = "";
            this.vipMobilePhone = "";
            this.VIPMobilePhone = "";
            this.openID = "";
            this.OpenID = "";
            this.IsSaving = false;

            #region 储值卡属性MDY 2011-09-24
            // Stored-value card state is cleared on every reset.
            this.cashCode = string.Empty;
            this.cashCodeTopGatheringMoney = string.Empty;
            this.cashCodeBeforeMoney = 0;
            this.cashCodeBeforeDisMoney = 0;
            this.cashCodeMobilePhone = string.Empty;
            this.cashCodeMemo = string.Empty;
            #endregion
        }
        #endregion

        /// <summary>
        /// 是否允许折扣
        /// </summary>
        public bool AllowDiscountCard
        {
            get { return fbitAllowDiscountCard; }
            set { fbitAllowDiscountCard = value; }
        }

        private bool isClearMainVouchPromotionID = false;
        /// <summary>
        /// 是否清除主单活动ID
        /// </summary>
        public bool IsClearMainVouchPromotionID
        {
            get { return isClearMainVouchPromotionID; }
            set { isClearMainVouchPromotionID = value; }
        }


        private bool isClearMainVouchDisCardCode = false;
        /// <summary>
        /// 是否清除主单的折扣卡号
        /// </summary>
        public bool IsClearMainVouchDisCardCode
        {
            get { return isClearMainVouchDisCardCode; }
            set { isClearMainVouchDisCardCode = value; }
        }

        public double OldDiscountRate
        {
            get { return dVipDiscountRate; }
            set { dVipDiscountRate = value; }
        }

        /// <summary>
        /// 是否已经刷会员卡
        /// </summary>
        public bool HasVipCustomer
        {

            get
            {
                // Relies on GetDisNodeAttributeValue returning "" for a missing attribute, so a
                // card number is the only test for an attached VIP.
                string VipCode = this.GetDisNodeAttributeValue("VIP折扣", "VIP卡号").ToString();
                if (!string.IsNullOrEmpty(VipCode))
                {
                    return true;
                }
                return false;
            }
        }

        public void SetVipCustomer(string vipCode)
        {
            // Writes only the card number; 折扣状态 and the other VIP attributes are left unchanged.
            this.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", vipCode);
        }

        public string VipCodeFromOweCustomer
        {
            get { return strVipCodeFromOweCustomer; }
            set { strVipCodeFromOweCustomer = value; }
        }

        public string VipIDFromOweCustomer
        {
            get { return strVipIDFromOweCustomer; }
            set { strVipIDFromOweCustomer = value; }
        }

        /// <summary>
        /// 当前积分
        /// </summary>
        public double VipPoint
        {
            // -1 after construction and after CreateNewMdlDisInfo, until a caller stores a point
            // balance.
            get { return dPoint; }
            set { dPoint = value; }
        }
    }
}
