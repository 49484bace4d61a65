/*
 * Checks DeviceManager against the device settings under the installation's Data folder. With the
 * shipped settings it hands out the standard cash drawer and a line display that shows a sale's
 * fields. With custom settings it skips a drawer that cannot load and a disabled one, and it gives
 * no display. Because those settings are read once per program, the custom case runs in a separate
 * AppDomain and returns its results through domain data.
 */
using System;
using System.Collections;
using System.IO;
using UFIDA.Retail.NPos;
using UFIDA.Retail.NPos.Devices.Hardware;
using UFIDA.Retail.Npos.StandardCashDrawer;
using Xunit;

namespace UFIDA.Retail.Devices.Tests
{
    public class DeviceManagerTests
    {
        [Fact]
        public void DeviceConfigOpensTheDrawerAndShowsTheSaleOnTheLineDisplay()
        {
            // DataPath must be set before DeviceManager is first asked for a device, since the
            // settings are found under it.
            Installation.LoadDataPath();
            ICashDrawerControl drawer = DeviceManager.getCashDrawer();
            drawer.openDrawer();
            // One openDrawer call counts exactly one opening on the concrete CashDrawer.
            Assert.Equal(1, Assert.IsType<CashDrawer>(drawer).OpenCount);

            ILineDisplayControlExt display = DeviceManager.getLineDisplayExt();
            Hashtable sale = new Hashtable();
            sale.Add("TotalAmount", "12.50");
            sale.Add("ItemName", "苹果");
            display.DisplayFormatedText(sale, 0);
            // The fields were added TotalAmount first, but the display shows ItemName first; each
            // line is "key: value".
            Assert.Equal(new[] { "ItemName: 苹果", "TotalAmount: 12.50" }, Assert.IsType<LineDisplay>(display).Lines);
            // A null sale with mode 2 leaves the display with no lines.
            display.DisplayFormatedText(null, 2);
            Assert.Empty(((LineDisplay)display).Lines);
        }

        [Fact]
        public void ADrawerThatCannotLoadGivesWayToTheNextAndNoDisplayMeansNone()
        {
            // The device settings are read once in a program's life, so a program with these
            // settings is a domain of its own.
            string custom = Installation.WriteCustom("DeviceConfig.xml",
                "<configuration><npos><DeviceConfig>" +
                "<cashDrawer><name>Missing</name><type>No.Such.Drawer</type><assembly>UFIDA.Retail.NPos.DeviceManager</assembly><enabled>true</enabled></cashDrawer>" +
                "<cashDrawer><name>Off</name><type>No.Such.Drawer</type><assembly>UFIDA.Retail.NPos.DeviceManager</assembly><enabled>false</enabled></cashDrawer>" +
                "<cashDrawer><name>Standard</name><type>UFIDA.Retail.Npos.StandardCashDrawer.CashDrawer</type><assembly>UFIDA.Retail.NPos.DeviceManager</assembly><enabled>true</enabled></cashDrawer>" +
                "</DeviceConfig></npos></configuration>");
            // The new domain gets the current domain's setup, so it finds the same assemblies and
            // base folder.
            AppDomain program = AppDomain.CreateDomain("custom devices", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                // LoadDevices is static, so the callback crosses into the other domain without
                // carrying the test instance with it.
                program.DoCallBack(LoadDevices);
                // Missing cannot load and Off is disabled, so the drawer handed out is the
                // Standard entry's CashDrawer.
                Assert.Equal(typeof(CashDrawer).FullName, program.GetData("drawer"));
                // No display entry is configured, so none is given.
                Assert.Null(program.GetData("display"));
            }
            finally
            {
                // The domain is unloaded before the custom file is deleted, even when an assertion
                // fails.
                AppDomain.Unload(program);
                File.Delete(custom);
            }
        }

        private static void LoadDevices()
        {
            Installation.LoadDataPath();
            // Only the type name is stored, as a string that crosses back to the calling domain.
            AppDomain.CurrentDomain.SetData("drawer", DeviceManager.getCashDrawer().GetType().FullName);
            AppDomain.CurrentDomain.SetData("display", DeviceManager.getLineDisplayExt());
        }
    }
}
