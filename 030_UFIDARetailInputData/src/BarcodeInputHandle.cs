/*
 * Two entry points open the barcode input dialog modally, one with IsInOutBill false and one with
 * it true. Both pass on the external call arguments, and a new form is created for each call.
 */
using System.Xml;
using UFIDA.Retail.BarcodeInput;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 盘点、调出单据的条码录入：打开扫描窗口（UFIDA.Retail.BarcodeInput.frmBarcodeInput），
    /// 每个条码按条码规则或商品档案解析后加为单据的明细行。
    /// </summary>
    public class BarcodeInputHandle
    {
        /// <summary>
        /// 盘点录入：按盘点单（实盘单）的盘点范围检查商品
        /// </summary>
        public void CheckInputData(object sender, ExternalMethodCallArgs args)
        {
            ShowBarcodeInput(args, false);
        }

        /// <summary>
        /// 修改单据时的录入：不做盘点范围检查
        /// </summary>
        public void CheckInputDataForModify(object sender, ExternalMethodCallArgs args)
        {
            ShowBarcodeInput(args, true);
        }

        private static void ShowBarcodeInput(ExternalMethodCallArgs args, bool isInOutBill)
        {
            // The using block disposes the form once ShowDialog returns, whatever the cashier did
            // in it.
            using (frmBarcodeInput form = new frmBarcodeInput())
            {
                form.ExternalMethodCall = args;
                form.IsInOutBill = isInOutBill;
                form.ShowDialog();
            }
        }
    }
}
