/*
 * Holds the node and attribute names used in the discount-information XML, plus one helper that
 * writes an attribute on every node with a given name. Vip_Name and VipName have the same text,
 * but their comments give them different uses (node name versus message module).
 */
using System.Xml;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣算法公共项：折扣信息（Root/折扣）的结点名、属性名，及其设置方法
    /// </summary>
    public static class DiscountAlgorithms
    {
        /// <summary>VIP折扣结点</summary>
        public const string Vip_Name = "VIP折扣";
        /// <summary>VIP折扣的提示模块</summary>
        public const string VipName = "VIP折扣";
        /// <summary>促销活动结点</summary>
        public const string SalesPromotion_Name = "促销活动";
        /// <summary>促销组合结点</summary>
        public const string SalesPromotionGroup_Name = "促销组合";
        /// <summary>折扣卡结点</summary>
        public const string DiscountCardDiscount_Name = "折扣卡";
        /// <summary>自费活动结点</summary>
        public const string SpecialGiftsDiscount_Name = "自费活动";
        /// <summary>在线折扣结点</summary>
        public const string OnLineDiscount_Name = "在线折扣";
        /// <summary>积分抵款的提示模块</summary>
        public const string IntegralOffset_Name = "积分抵款";

        /// <summary>
        /// Nested static classes only group the attribute-name constants under the path
        /// XML.NodeValue.
        /// </summary>
        public static class XML
        {
            /// <summary>
            /// 折扣结点的属性名
            /// </summary>
            public static class NodeValue
            {
                public const string DISCOUNTFLAG_NAME = "折扣状态";
                public const string SALESPROMOTIONGROUP_ID = "促销组合ID";
                public const string SELFCONSUME_NAME = "是自费";
                public const string SALERETURN_NAME = "是退货";
            }
        }

        /// <summary>
        /// 设置折扣信息中所有名为strNodeName的结点的属性
        /// </summary>
        public static void AllNodeSetAttributeValue(ModelDiscountInfo objMdlDisInfo, string strNodeName, string strAttributeName, string strValue)
        {
            // The axis descendant-or-self:: includes DisXmlNode itself when its name matches.
            // strNodeName must be a valid XPath name test, such as one of the constants above, or
            // SelectNodes throws. When no node matches, nothing changes.
            foreach (XmlElement node in objMdlDisInfo.DisXmlNode.SelectNodes("descendant-or-self::" + strNodeName))
            {
                node.SetAttribute(strAttributeName, strValue);
            }
        }
    }
}
