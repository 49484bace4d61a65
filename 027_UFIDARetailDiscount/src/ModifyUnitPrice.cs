/*
 * Changes the retail price of the current sales line by hand, as one discount type behind the
 * IDiscount interface. ItemDiscount first runs ExecuteDistinguish, which refuses the change if the
 * sale or line is in any state that blocks it. It then calls GetModifyUnitPriceParameter, which
 * loads an input form from a DLL named in the discount settings, passes it the old price and its
 * limits through the form's Tag, and stores the entered value back into the discount info.
 * ItemDiscount reads that value, sets every price on the line to it, recomputes the amounts, flags
 * the row as manually priced, and hands the line to EffaceMoney.
 */
using System;
using System.Text;
using UFIDA.Retail.Components;
using System.Windows.Forms;
using System.Reflection;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Promotion;

namespace UFIDA.Retail.Discount
{
    public class ModifyUnitPrice : IDiscount
    {
        #region 构造函数
        public ModifyUnitPrice()
        { }
        #endregion

        /// <summary>
        /// 实现单品折扣
        /// </summary>
        /// <param name="objModelItem">单品的模型数据</param>
        /// <param name="objMdlDisInfo">折扣的参数,包括折扣执行时的参数或者需要保存的参数.
        ///<para>MdtName："IDiscounts",节点名.用来包装折扣的相关参数.</para>
        ///<para>MinChildName:"比如修改的单价参数"</para>
        ///<para>action:内部节点,是需要取或保存的值,比如说修改单价时,action会包括两个属性,即修改后的单价和记录原单价</para>
        ///MdlDisData 将保存折扣执行时的参数.MdlDisData包含了一个节点信息的字符串集(形如:<MdtName><DisChildName><Action></Action></DisChildname></MdtName>)
        ///例子1:MdlDisData.DisChildName("改单价").Action("改后单价").Value="200"
        ///例子2:MdlDisData.MdtName="IDiscounts" ,actionName:"changePrice"</param>
        /// <returns> 折扣执行结果,成功,返回true ; 否则返回false </returns>
        public bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // The guard check runs before the form is shown, so a blocked line never opens the
            // price dialog.
            if (!ExecuteDistinguish(ref objModelItem, ref objMdlDisInfo))
            {
                return false;
            }

            // False here means the dialog came back with an empty value, and the line is left
            // unchanged.
            if (!GetModifyUnitPriceParameter(objModelItem, ref objMdlDisInfo))
            {
                return false;
            }

            // The value read here is the one GetModifyUnitPriceParameter just stored under the
            // same node and attribute names.
            double newPrice = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("更改单价", "改后单价"));
            objModelItem.QuotePrice = newPrice;
            objModelItem.SalesPromotionPrice = newPrice;
            objModelItem.DisUnitPrice = newPrice;

            // Because the quote and discounted prices are now equal, the discount amount comes out
            // as zero; with quantity 3 at 12.50, receivable and actual sale are both 37.50.
            objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
            objModelItem.FactSellMoney = objModelItem.Quantity * objModelItem.DisUnitPrice;
            objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
            // 100 means no discount, which matches the zero discount amount.
            objModelItem.DiscountRate = 100;
            objModelItem.SceneDiscountPrice = newPrice;

            // The model's values are written back to the ItemData row at RowIndex before the flag
            // below is set directly on ItemRow.
            objModelItem.ItemData.Update(objModelItem, objModelItem.RowIndex);
            // The column has to exist before the row indexer can write to it, so it is added the
            // first time any line's price is changed.
            if (!objModelItem.ItemData.Columns.Contains("QuetoPriceChanged"))
            {
                objModelItem.ItemData.Columns.Add("QuetoPriceChanged", typeof(int));
            }
            // The value 0 is what ModelVIP.isChangeQuotePrice reads as a manually changed price,
            // so the VIP price logic will keep flotPrice instead of looking it up again.
            objModelItem.ItemRow["QuetoPriceChanged"] = 0;

            // EffaceMoney processes the line only after the new amounts are in place.
            EffaceMoney effaceObj = new EffaceMoney();
            effaceObj.ItemDiscountFor(ref objModelItem);

            return true;
        }

        /// <summary>
        /// Runs the checks in order, and the first one that matches shows a message by section and
        /// code and returns false; the line passes only if none match.
        /// </summary>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            ItemData ItemData = objModelItem.ItemData;
            bool isdisState = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));

            // Presell states 3 and 4 share one message, while 5 and 6 share another.
            if (ItemData.PresellState == 4 || ItemData.PresellState == 3)
            {
                ItemData.MessageBox("预订", "YD0013");
                return false;
            }
            else if (ItemData.PresellState == 5 || ItemData.PresellState == 6)
            {
                ItemData.MessageBox("预订", "YD0014");
                return false;
            }
            else if (ItemData.Rows.Count <= 0)
            {
                ItemData.MessageBox("零售价", "LSJ0001");
                return false;
            }
            else if (objModelItem.RowIndex.Equals(ItemData.Count))
            {
                ItemData.MessageBox("零售价", "LSJ0002");
                return false;
            }
            else if (!ItemData.IsSaleState)
            {
                ItemData.MessageBox("零售价", "LSJ0010");
                return false;
            }
            else if (objModelItem.IsPromotionGroup)
            {
                ItemData.MessageBox("零售价", "LSJ0004");
                return false;
            }
            else if (!Tools.GetBoolSysPara("CanModifyPrice"))
            {
                ItemData.MessageBox("零售价", "LSJ0012", objModelItem.ItemName);
                return false;

            }
            else if (!objModelItem.IsPriceCanBeModify)
            {
                ItemData.MessageBox("零售价", "LSJ0006", objModelItem.ItemName);
                return false;
            }
            else if (!objModelItem.IsPriceCanBeModify)
            {
                ItemData.MessageBox("零售价", "LSJ0008", objModelItem.ItemName);
                return false;
            }
            else if (ItemData.IsSaleState && objModelItem.Quantity < 0)
            {
                ItemData.MessageBox("零售价", "LSJ0011");
                return false;
            }
            else if (objModelItem.IsLargess)
            {
                ItemData.MessageBox("零售价", "LSJ0013");
                return false;
            }

            else if (isdisState)
            {
                ItemData.MessageBox("零售价", "LSJ0003");
                return false;
            }
            else if (objModelItem.IsSceneDiscount)
            {
                ItemData.MessageBox("零售价", "LSJ0005");
                return false;
            }
            else if (objModelItem.IsDiscountCard)
            {
                ItemData.MessageBox("零售价", "LSJ0007");
                return false;
            }
            else if (objModelItem.ModelVIP.IsVIP)
            {
                ItemData.MessageBox("零售价", "LSJ0009", objModelItem.ItemName);
                return false;
            }
            else if (objModelItem.IsGiftToken)
            {
                ItemData.MessageBox("零售价", "LSJ0016", objModelItem.ItemName);
                return false;
            }
            else if (objModelItem.IsStoredCard)
            {
                ItemData.MessageBox("零售价", "LSJ0017", objModelItem.ItemName);
                return false;
            }


            return true;
        }

        private bool GetModifyUnitPriceParameter(ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            Assembly objAssembly;
            object obj;
            StringBuilder strBld = new StringBuilder();

            // The DLL path is the application start folder joined to the component name, and the
            // class name is used as the full type name passed to CreateInstance.
            string startupPath = Application.StartupPath;
            string dllNameSpace = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("更改单价", "组件名称"));
            string dllFileName = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("更改单价", "类名称"));
            objAssembly = Assembly.LoadFile(startupPath + "\\" + dllNameSpace);
            obj = objAssembly.CreateInstance(dllFileName);
            // The created object is cast to Form, so the named class must derive from it.
            Form objtFrom = (Form)obj;

            #region ==父窗口传子窗口
            // The form receives a Data element in its Tag carrying the title, the current quote
            // price, a numeric type, the price format, and an allowed range from 0.00 to
            // 10000000.00.
            strBld.Append("<Data Title ='零售价' ");
            strBld.AppendFormat(" OldValue ='{0}'", objModelItem.QuotePrice);
            strBld.Append(" DataType ='n' ");
            strBld.AppendFormat(" Format ='{0}'", SysPara.FormatPrice());
            strBld.Append(" MaxValue ='10000000.00' ");
            strBld.Append(" MinValue ='0.00' >");
            strBld.Append(" </Data>");

            objtFrom.Tag = strBld.ToString();
            #endregion
            // ShowDialog blocks until the form closes, and the form is expected to replace its Tag
            // with the entered value as a string.
            objtFrom.ShowDialog();

            #region ==接收子窗口的返回值
            string value = (string)objtFrom.Tag;
            // An empty Tag means no value was entered, so the method returns without saving
            // anything.
            if (value.Equals(""))
            {
                return false;
            }

            double dbValue = Tools.GetDblColumnValue(value);
            // The new price is stored as text in the discount info, where ItemDiscount reads it
            // back.
            objMdlDisInfo.SetDisNodeAttributeValue("更改单价", "改后单价", dbValue.ToString());
            
            #endregion

            #region 释放资源
            objAssembly = null;
            obj = null;
            objtFrom.Dispose();
            #endregion

            return true;
        }


        #region NotImplemented
        /// <summary>
        /// These overloads return true without touching their arguments, so a caller sees success
        /// but no change.
        /// </summary>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo)
        {
            return true;
        }

        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo)
        {
            return true;
        }

        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objModelDiscountInfo)
        {
            return true;
        }
        #endregion
    }
}
