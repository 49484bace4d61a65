using System;
using System.Data;
using System.IO;
using System.Xml;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.Discount.Tests
{
    /// <summary>
    /// A sale on the sale screen: its lines (ItemData laid out by the screen's template) and its discount
    /// state, with the discount engine the screen creates.
    /// </summary>
    internal sealed class Sale
    {
        public readonly ItemData Items = new ItemData();
        public ModelDiscountInfo Discounts = new ModelDiscountInfo();
        public readonly IDiscount Engine;

        public Sale()
        {
            XmlDocument layout = new XmlDocument();
            layout.Load(Path.Combine(Store.Root, "tests/UFIDA.Retail.Discount.Tests/SaleScreen.xml"));
            Items.XmlItemNode = (XmlElement)layout.SelectSingleNode("Root/开单实体区");
            Discounts.DisXmlNode = layout.SelectSingleNode("Root/折扣");
            Discounts.CreateNewMdlDisInfo(true);
            DiscountCreate create = (DiscountCreate)Activator.CreateInstance("UFIDA.Retail.Discount", "UFIDA.Retail.Discount.DiscountCreate").Unwrap();
            Engine = ((IDiscountCreate)create).CreateDiscount();
        }

        /// <summary>
        /// Adds a line of an item at its retail price, before the screen's blank input row.
        /// </summary>
        public ModelItem Add(string itemId, string name, double quantity, double price)
        {
            DataRow row = Items.NewRow();
            row["GUID"] = Guid.NewGuid().ToString();
            row["fchrItemID"] = itemId;
            row["fchrItemCode"] = name;
            row["fchrItemName"] = name;
            row["ftinItemModel"] = 1;
            row["flotQuantity"] = quantity;
            row["flotQuotePrice"] = price;
            row["flotPrice"] = price;
            row["flotPromotionPloyPrice"] = price;
            row["flotMoney"] = quantity * price;
            row["flotAccountReceivable"] = quantity * price;
            row["flotDiscount"] = 0d;
            row["flotDiscountRate"] = 100d;
            row["IsSalesPromotion"] = "False";
            Items.Rows.InsertAt(row, Items.Count);
            Items.DataTotals();
            return Items[Items.Count - 1];
        }

        /// <summary>
        /// Runs one of the screen's discount functions on the last line, as the screen does.
        /// </summary>
        public bool Run(string discountName)
        {
            Discounts.DiscountName = discountName;
            ModelItem item = Items[Items.Count - 1];
            bool result = Engine.ItemDiscount(ref item, ref Discounts);
            Items.DataTotals();
            return result;
        }

        public double Money(int line)
        {
            return Math.Round(Convert.ToDouble(Items.Rows[line]["flotMoney"]), 2);
        }
    }
}
