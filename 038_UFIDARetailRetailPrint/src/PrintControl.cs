/*
 * Drives receipt and report printing through two hosted ActiveX controls: axPOSPrinter for POS
 * receipt printers and axPrintControl for styled report printing, preview and page setup. Callers
 * get the one instance through Instance, which registers the COM components with RegsvrComponent
 * and retries once if construction fails. Receipt data flows DoPOSPrint → NoStubPOSPrint →
 * POSPrint, with DoPOSPrint printing the main copy plus one copy per stub, each labelled by
 * GetStubValue. Report calls go through PrintReport, which records the style path in
 * currentPrintStylePath. axPrintControl_SettingChanged later saves changed settings to that path
 * as a custom layout, and PrintReport uses it on the next call.
 */
using System;
using System.IO;
using System.Xml;
using System.Text;
using System.Windows.Forms;
using System.Diagnostics;
using System.Globalization;

using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailPrint
{
    public partial class PrintControl : UserControl
    {

        #region fields
        /// <summary>
        /// Style file path from the last PrintReport call, or "" when none was given or the file
        /// did not exist. axPrintControl_SettingChanged writes to it and may rewrite it.
        /// </summary>
        string currentPrintStylePath;
        /// <summary>
        /// Created lazily by Instance and kept for the life of the process.
        /// </summary>
        private static PrintControl _instance = null;
        #endregion


        #region construction and dispose methods
        /// <summary>
        /// Private, so Instance is the only way to obtain the control.
        /// </summary>
        private PrintControl()
        {
            InitializeComponent();
        }
        #endregion

        /// <summary>
        /// Registers msxml2.dll from the system directory and both OCX files from the startup
        /// directory, but only when msxml2.dll exists. Otherwise it returns early, showing an error
        /// only when PosPrintDesignVersion is "1", which is also its default. Any exception is
        /// logged and shown, never rethrown.
        /// </summary>
        public static void RegsvrComponent()
        { 
            try
            {
                Trace.WriteLine(UFIDA_Retail_RetailPrint.RES_STR_INFO_0013);
                string strMsxmlSysPath = Path.Combine(Environment.SystemDirectory, "msxml2.dll");

                string currentDirctory = Application.StartupPath;

                if (File.Exists(strMsxmlSysPath))
                {
                    Utility.ComponentHelper.Register(strMsxmlSysPath);
                    Utility.ComponentHelper.Register(Path.Combine(currentDirctory, @"PrintControl.ocx"));
                    Utility.ComponentHelper.Register(Path.Combine(currentDirctory, @"UFPOSPrintCtl.ocx"));
                }
                else
                {
                    if (SysPara.GetString("PosPrintDesignVersion", "1") == "1")
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0002);
                    }
                    return;
                }
                Trace.WriteLine(UFIDA_Retail_RetailPrint.RES_STR_INFO_0014);
            }
            catch (Exception ex)
            {
                Utility.Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0003);
            }
        }

        public static PrintControl Instance
        {
            get
            {
                // If the constructor throws, the components are registered and construction is
                // tried once more. An exception on that second try reaches the caller and leaves
                // _instance null.
                if (_instance == null)
                {
                    try
                    {
                        Trace.WriteLine(UFIDA_Retail_RetailPrint.RES_STR_INFO_0015);
                        _instance = new PrintControl();
                        Trace.WriteLine(UFIDA_Retail_RetailPrint.RES_STR_INFO_0016);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(UFIDA_Retail_RetailPrint.RES_STR_INFO_0017);
                        Utility.Logger.WriteLine(ex.Message);

                        RegsvrComponent();
                        _instance = new PrintControl();
                    }
                }
                return _instance;
            }
        }


        #region Print Methods
        /// <summary>
        /// Prints the receipt StubNum + 1 times. Example with StubNum = 2: i = 0 prints with an
        /// empty label, i = 1 with RES_STR_INFO_0021 and i = 2 with RES_STR_INFO_0022. A negative
        /// StubNum prints nothing.
        /// </summary>
        public void DoPOSPrint(string xmlData)
        {
            try
            {
                XmlDocument xxk = new XmlDocument();
                xxk.XmlResolver = null;
                // Must run before LoadXml(xmlData), because GetStubPosPrint loads its own XML into
                // the same document. Because the stub is cloned from xxk, it still belongs to xxk
                // after the reload and can be inserted without importing.
                XmlNode xn = GetStubPosPrint(xxk);

                xxk.LoadXml(xmlData);
                // If there is no layout root, rm is null and the exception lands in the catch,
                // which prints the data once without a stub line.
                XmlNode rm = xxk.SelectSingleNode("layout");

                // Either way, the stub ends up as the first child of layout, which the next line
                // relies on.
                if (rm.ChildNodes.Count > 0)
                {
                    XmlNode rm1 = rm.ChildNodes[0];
                    rm.InsertBefore(xn, rm1);
                }
                else
                {
                    rm.AppendChild(xn);
                }
                xn = rm.ChildNodes[0];
                int strStubNum = SysPara.GetInteger("StubNum", 0);
                for (int i = 0; i <= strStubNum; i++)
                {
                    // xn.ChildNodes[0] is the single item element built by GetStubPosPrint. Each
                    // pass overwrites its value and reserializes the whole document before
                    // printing.
                    xn.ChildNodes[0].Attributes["value"].Value = GetStubValue(i, strStubNum);
                    xmlData = xxk.InnerXml;
                    NoStubPOSPrint(xmlData);
                }
            }
            catch (Exception ex)
            {
                Utility.Logger.WriteLine(ex.Message);
                NoStubPOSPrint(xmlData);
            }
        }

        /// <summary>
        /// Maps a copy index to its label. Index 0, or anything outside 1–10, gives "". For index 1
        /// the label depends on whether exactly one stub is configured.
        /// </summary>
        public string GetStubValue(int i, int intStub)
        {
            string strValue = "";
            switch (i)
            {
                case 1:
                    if (intStub.Equals(1))
                    {
                        strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0020;
                    }
                    else
                    {
                        strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0021;
                    }
                    break;
                case 2:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0022;
                    break;
                case 3:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0023;
                    break;
                case 4:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0024;
                    break;
                case 5:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0025;
                    break;
                case 6:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0026;
                    break;
                case 7:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0027;
                    break;
                case 8:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0028;
                    break;
                case 9:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0029;
                    break;
                case 10:
                    strValue = UFIDA_Retail_RetailPrint.RES_STR_INFO_0030;
                    break;
            }
            return strValue;
        }

        /// <summary>
        /// Builds a one-column list with one left-aligned string item whose value is empty. The
        /// clone is independent of the document's content, so it survives the caller's next
        /// LoadXml.
        /// </summary>
        private XmlNode GetStubPosPrint(XmlDocument xmlDoc)
        {
            StringBuilder builder = new StringBuilder();
            builder.Append("<list cols='1' colswidth='400'>");
            builder.Append("<item title='' type='string' align='left' colspan='1' value='' />");
            builder.Append("</list>");
            xmlDoc.LoadXml(builder.ToString());
            XmlNode xn = xmlDoc.SelectSingleNode("list").Clone();
            return xn;
        }

        /// <summary>
        /// Exceptions from the ActiveX calls are not caught here; NoStubPOSPrint catches them. XML
        /// that fails validation only shows a warning, and nothing is printed.
        /// </summary>
        public void POSPrint(string Data, string POSPrinter)
        {
            this.axPOSPrinter.OpenPOSPrinter(POSPrinter);
            if (!this.axPOSPrinter.ValidateXML(Data))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailPrint.RES_STR_INFO_0004);
                return;
            }
            this.axPOSPrinter.PrintReceipt(Data);
        }

        public void NoStubPOSPrint(string Data)
        {
            // Checks run in order: the data must not be blank, PosPrintName must be set, and
            // msxml2.dll must exist when PosPrintDesignVersion is "1". The first failed check
            // shows a message and stops.
            if (Data == null || Data.Trim().Length <= 0)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0005);
                return;
            }
            string strPrinterName = SysPara.GetString("PosPrintName");
            if (strPrinterName.Trim() == string.Empty)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailPrint.RES_STR_INFO_0006);
                return;
            }
            if (SysPara.GetString("PosPrintDesignVersion", "1") == "1")
            {
                string strMsxmlSysPath = Path.Combine(Environment.SystemDirectory, "msxml2.dll");
                if (!File.Exists(strMsxmlSysPath))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailPrint.RES_STR_INFO_0002);
                    return;
                }
            }
            try
            {
                Trace.WriteLine("PrintControl.NoStubPOSPrint():" + strPrinterName);
                POSPrint(Data, strPrinterName);
            }
            catch (Exception ex)
            {
                Utility.Logger.WriteLine(ex.Message);
                // After a failure, the components are re-registered and the print is tried exactly
                // once more. A second failure is logged and shown, not thrown.
                try
                {
                    Trace.WriteLine(string.Format(UFIDA_Retail_RetailPrint.RES_STR_INFO_0019, ex.Message));
                    RegsvrComponent();
                    POSPrint(Data, strPrinterName);
                }
                catch (Exception ex2)
                {
                    Utility.Logger.WriteLine(ex2.Message);
                    RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0007);
                }
            }
        }

        // 打印
        public void DoPrint(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath)
        {
            PrintReport(PrintOperationType.Print, Data, IsDataFile, Style, IsStyleFile, StylePath);
        }

        public void DoPageSetup(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath)
        {
            PrintReport(PrintOperationType.PageSetup, Data, IsDataFile, Style, IsStyleFile, StylePath);
        }

        public void DoPrintPreview(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath)
        {
            PrintReport(PrintOperationType.PrintPreview, Data, IsDataFile, Style, IsStyleFile, StylePath);
        }

        /// <summary>
        /// Shared path for DoPrint, DoPageSetup and DoPrintPreview. The empty checks use Length,
        /// not Trim, so whitespace-only data or style passes them.
        /// </summary>
        private void PrintReport(PrintOperationType oper, string strData,
                                    bool bDataFile, string strStyle, bool bStyleFile, string StylePath)
        {
            if (strData == null || strData.Length <= 0)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0008);
                return;
            }
            if (strStyle == null || strStyle.Length <= 0)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0009);
                return;
            }
            // Recording "" here for a missing file makes axPrintControl_SettingChanged skip saving
            // for this report.
            if (StylePath == null || StylePath.Length <= 0 || !File.Exists(StylePath))
            {
                currentPrintStylePath = "";
            }
            else
            {
                currentPrintStylePath = StylePath;
            }

            try
            {
                // Saving must be enabled on the control before the operation runs.
                if (!this.axPrintControl.EnableSave)
                {
                    this.axPrintControl.EnableSave = true;
                }
                // A style file whose root has a Custom attribute, as written by
                // axPrintControl_SettingChanged, replaces the passed style with the file's full
                // XML.
                if (File.Exists(StylePath))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.XmlResolver = null;
                    xmlDoc.Load(StylePath);
                    if (xmlDoc.DocumentElement.HasAttribute("Custom"))
                    {
                        strStyle = xmlDoc.OuterXml;
                    }
                }

                this.axPrintControl.SetDataStyleXML(strData, bDataFile, strStyle, bStyleFile, "Default");
                // Passes the UI culture name, for example "zh-CN", to the control.
                this.axPrintControl.SetLangID(CultureInfo.CurrentUICulture.Name);
                switch (oper)
                {
                    case PrintOperationType.PageSetup:
                        // TriggerEvent(0) runs only when PageSetup returns 0; any other return
                        // skips it.
                        if (this.axPrintControl.PageSetup() == 0)
                        {
                            this.axPrintControl.TriggerEvent(0);
                        }
                        break;
                    case PrintOperationType.Print:
                        this.axPrintControl.DoPrint();
                        break;
                    case PrintOperationType.PrintPreview:
                        this.axPrintControl.PrintPreview();
                        break;
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and shown with the exception text appended to the message.
                Utility.Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_RetailPrint.RES_STR_INFO_0010 + ex.Message);
            }
        }


        private void axPrintControl_SettingChanged(object sender, AxPRINTCONTROLLib._DPrintControlEvents_SettingChangedEvent e)
        {
            // Saving is skipped if either setting is null, no style path was recorded, the file no
            // longer exists, or either setting converts to an empty string.
            if (e.varLocalSettings == null || e.varModuleSettings == null)
            {
                return;
            }
            if (currentPrintStylePath == null || currentPrintStylePath == string.Empty)
            {
                return;
            }
            if (!File.Exists(currentPrintStylePath))
            {
                return;
            }
            string localSettings = e.varLocalSettings.ToString();
            string moduleSettings = e.varModuleSettings.ToString();
            if (localSettings.Length <= 0 || moduleSettings.Length <= 0)
            {
                return;
            }
            XmlDocument xmlDoc = new XmlDocument();
            bool passed = false;
            try
            {
                // The Custom='True' root attribute is what PrintReport checks to use this file
                // instead of the passed style.
                xmlDoc.LoadXml("<格式 Custom='True'>" + localSettings + moduleSettings + "</格式>");
                // Example: C:\Pos\PXSL\bill.xslt becomes C:\Pos\PTMP\bill.xml. Only the check
                // lowercases the path; Replace is case-sensitive and replaces every occurrence.
                // The field keeps the new path for later saves.
                if (currentPrintStylePath.ToLower().EndsWith(".xslt"))
                {
                    // 以前的自定义预览打印格式保存在单据中，现在的自定义预览打印格式保存在POS本地目录下面
                    currentPrintStylePath = currentPrintStylePath.Replace("PXSL", "PTMP").Replace("xslt", "xml");
                }
                Utility.XmlLibrary.SaveXmlFile(xmlDoc, currentPrintStylePath);
                passed = true;
            }
            catch (Exception ex)
            {
                Utility.Logger.WriteLine(ex.Message);
            }
            finally
            {
                // The finally block shows the outcome whether the save succeeded or an exception
                // was logged.
                if (passed)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailPrint.RES_STR_INFO_0011);
                }
                else
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailPrint.RES_STR_INFO_0012);
                }
                xmlDoc = null;
            }
        }
        #endregion
    }
}
