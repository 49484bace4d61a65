using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.BarcodeInput;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Tests;
using Xunit;

namespace UFIDA.Retail.Barcode.Tests
{
    /// <summary>
    /// The scan window on the stock-out document (单据_其他出库单), as its 扫描录入 opens it for an
    /// in/out document: a scanned barcode adds the item as a line of the document's grid.
    /// </summary>
    public class BarcodeInputTests : IDisposable
    {
        private readonly string rule = Guid.NewGuid().ToString();
        private readonly string item = Guid.NewGuid().ToString();
        private readonly frmMain document;

        public BarcodeInputTests()
        {
            StoreDatabase.Prepare();
            // The window first: a constructor that throws leaves no rows behind (Dispose is not called then).
            document = new frmMain(null, "单据_其他出库单");
            StoreDatabase.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fchrBarCode, flotQuotePrice, ftinItemModel) VALUES (@p0, 'T9SCAN', N'矿泉水', '6920000000017', 2, 1)", item);
            // A store's own code for the item (a rule of type 1): only the barcode rules know it.
            StoreDatabase.Execute("INSERT INTO barCodeRule (fchrRuleID, fchrRuleCode, fintType, fintLen, fbitUsed) VALUES (@p0, 'T9SCAN', 1, 13, 1)", rule);
            StoreDatabase.Execute("INSERT INTO BarCodeRuleCollateDetail (fchrCollateDetailID, fchrRuleID, fchrBarCodeNO, fchrItemID) VALUES (@p0, @p1, '2100000000013', @p2)", Guid.NewGuid().ToString(), rule, item);
            document.Show();
        }

        public void Dispose()
        {
            document.Dispose();
            StoreDatabase.Execute("DELETE FROM BarCodeRuleCollateDetail WHERE fchrRuleID = @p0", rule);
            StoreDatabase.Execute("DELETE FROM barCodeRule WHERE fchrRuleID = @p0", rule);
            StoreDatabase.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
        }

        private frmBarcodeInput ScanWindow()
        {
            XmlDocument config = new XmlDocument();
            config.LoadXml("<AddByBarCode vouchType=\"OutVouch\"/>");
            ExternalMethodCallArgs args = new ExternalMethodCallArgs();
            args.HandleEvent = new HandleEvent(document.init);
            args.ConfigNode = config.DocumentElement;
            frmBarcodeInput scan = new frmBarcodeInput();
            scan.ExternalMethodCall = args;
            scan.IsInOutBill = true;
            return scan;
        }

        private DataRow[] Lines()
        {
            return ((DataSet)document.init.DGrid.DataSource).Tables[ApplicationConstraints.DetailTableName].Select("fchrItemID = '" + item + "'");
        }

        [Fact]
        public void BarcodeOfARuleBecomesALineWithTheQuantity()
        {
            using (frmBarcodeInput scan = ScanWindow())
            {
                Assert.Equal("条码 2100000000013 已录入。", scan.InputBarCode("2100000000013", 3));
            }
            DataRow line = Assert.Single(Lines());
            Assert.Equal(3.0, Convert.ToDouble(line["flotQuantity"]));
            Assert.Equal("T9SCAN", line["fchrItemCode"]);
        }

        [Fact]
        public void UnknownBarcodeAddsNothing()
        {
            using (frmBarcodeInput scan = ScanWindow())
            {
                Assert.Equal("没有找到该条码对应的商品！", scan.InputBarCode("6920000000099", 1));
            }
            Assert.Empty(Lines());
        }
    }
}
