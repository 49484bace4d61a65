/*
 * Drives one print job. Print clears TableCache unless a non-empty StubName parameter is given,
 * points the shared TemplateManager at this document's data-source manager, loads the template
 * document if none is set, and pushes Parameters and a PrintCount into it. It then dispatches on
 * PrintMode to a text, image, MT, DIGI, ESC or mixed text-and-image print control. Each content
 * getter builds a fresh FillDataContext carrying ConnectionString and asks the template document
 * for text, images or both. GetPrintConfig combines global PosPrintConfig settings with the
 * template's flags for the controls. Only the image path raises the Printing and Printed events.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Xml.Serialization;
using System.Configuration;
using UFIDA.Retail.Common;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common
{
    public class PosPrintDocument
    {
        private String printerName;

        public String PrinterName
        {
            get { return printerName; }
            set { printerName = value; }
        }

        /// <summary>
        /// This value is only passed through to PrintConfig, and its format is not interpreted in
        /// this class.
        /// </summary>
        private String multiPrinterNames;

        public String MultiPrinterNames
        {
            get { return multiPrinterNames; }
            set { multiPrinterNames = value; }
        }

        private String paperName;

        public String PaperName
        {
            get { return paperName; }
            set { paperName = value; }
        }

        private TemplateDocument templateDocument;

        public TemplateDocument TemplateDocument
        {
            get { return templateDocument; }
            set { templateDocument = value; }
        }

        /// <summary>
        /// The delegate fields back the events so that FirePrinting and FirePrinted can check for
        /// subscribers and invoke them directly.
        /// </summary>
        private EventHandler printing;

        public event EventHandler Printing
        {
            add { printing += value; }
            remove { printing -= value; }
        }

        private EventHandler printed;

        public event EventHandler Printed
        {
            add { printed += value; }
            remove { printed -= value; }
        }


        private String templateName;

        public String TemplateName
        {
            get { return templateName; }
            set { templateName = value; }
        }

        private String connectionString;

        public String ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value; }
        }

        private IReportDataSourceManager reportDataSourceManager;

        public IReportDataSourceManager ReportDataSourceManager
        {
            get { return reportDataSourceManager; }
            set { reportDataSourceManager = value; }
        }

        /// <summary>
        /// SetParameters iterates the keys as strings, so any non-string key makes the loop throw
        /// InvalidCastException.
        /// </summary>
        private Hashtable parameters;

        public Hashtable Parameters
        {
            get { return parameters; }
            set { parameters = value; }
        }

        private PrintMode printMode;
        /// <summary>
        /// 指定小票打印方式
        /// </summary>
        public PrintMode PrintMode
        {
            get { return printMode; }
            set { printMode = value; }
        }

        /// <summary>
        /// Parameters is non-null after construction. PrintMode starts from the global
        /// configuration and can be replaced by the template's own mode during Print.
        /// </summary>
        public PosPrintDocument()
        {
            Parameters = new Hashtable();
            PrintMode = PosPrintConfig.Instance.PrintMode;
        }

        public PosPrintDocument(String templateName)
            : this()
        {
            TemplateName = templateName;
        }

        /// <summary>
        /// The order of steps is required. The template must be loaded before SetParameters writes
        /// into it, and SetParameters must run before the dispatch because it can change printMode.
        /// </summary>
        public void Print()
        {
            //此句为提高小票打印速度进行了修改!
            if (!Parameters.Contains("StubName") ||
                (String.IsNullOrEmpty(Parameters["StubName"].ToString())))
            {
                // The table cache is cleared when no non-empty StubName is supplied. When a
                // StubName is supplied, the cached tables from earlier jobs are kept.
                TableCache.Reset();
            }

            Logger.WriteLine("开始打印...");

            // This is assigned on the shared singleton before the template is looked up, so it
            // also affects every other user of TemplateManager.Instance.
            TemplateManager.Instance.ReportDataSourceManager = ReportDataSourceManager;
            Logger.WriteLine("正在加载模板文档...");
            LoadTemplateDocument(); //加载模板

            Logger.WriteLine("正在设置参数...");
            SetParameters(); //设置模板参数

            //根据打印模式进行不同的打印操作
            if (PrintMode == PrintMode.Text)
            {
                //以文本方式进行打印
                String printText = GetPrintText();
                // Text mode sends the whole job as one string to TextPrintControlV2, together with
                // the printer name and the combined configuration.
                PrintText(printText);
            }
            else if (PrintMode == PrintMode.Image)
            {
                //以图片方式进行打印
                Logger.WriteLine("正在生成图片...");
                List<Object> printImageList = GetPosPrintImages();
                Logger.WriteLine("正在打印图片...");
                PosPrintImage(printImageList);
            }
            else if (PrintMode == PrintMode.MT)
            {
                String printText = GetPrintText();
                PrintMTText(printText);
            }
            else if (PrintMode == PrintMode.DIGI)
            {
                String printText = GetPrintText();
                PrintDIGIText(printText);
            }
            else if (PrintMode == PrintMode.ESC)
            {
                List<Object> printTextAndImageList = GetPrintTextAndImage();
                PrintESCText(printTextAndImageList);
            }
            else
            {
                // Any mode not matched above, including PrintMode.Default, prints mixed text and
                // images.
                Logger.WriteLine("正在生成文本和图片...");
                List<Object> printTextAndImageList = GetPrintTextAndImage();
                Logger.WriteLine("正在打印文本和图片...");
                PrintTextAndImage(printTextAndImageList);
            }
            Logger.WriteLine("打印结束...");
        }

        private void PrintTextAndImage(List<Object> printTextAndImageList)
        {
            TextAndImagePrintControl c = new TextAndImagePrintControl();
            c.Print(PrinterName, printTextAndImageList, GetPrintConfig());
        }

        /// <summary>
        /// A new PrintConfig is built on each call. It reads templateDocument, so it can only be
        /// called after LoadTemplateDocument has set that field.
        /// </summary>
        private UFIDA.Retail.PosPrint.Utility.PrintConfig GetPrintConfig()
        {
            UFIDA.Retail.PosPrint.Utility.PrintConfig printConfig = new UFIDA.Retail.PosPrint.Utility.PrintConfig();
            printConfig.LinesBeforeCut = PosPrintConfig.Instance.LinesBeforeCut;
            printConfig.CutCommand = PosPrintConfig.Instance.CutCommandBytes;
            printConfig.PrintFontFamily = PosPrintConfig.Instance.PrintFontFamily;
            printConfig.PrintFontSize = PosPrintConfig.Instance.PrintFontSize;
            printConfig.CommonPrintFontSize = PosPrintConfig.Instance.CommonPrintFontSize;
            printConfig.LetterWidth = PosPrintConfig.Instance.LetterWidth;
            printConfig.CommonLetterWidth = PosPrintConfig.Instance.CommonLetterWidth;
            // These three flags come from the loaded template. The printer names come from this
            // document, and the remaining settings come from the global configuration.
            printConfig.IsPosPrint = templateDocument.IsPosPrint;
            printConfig.IsPrintLabel = templateDocument.IsPrintLabel;
            printConfig.PaperName = PosPrintConfig.Instance.PaperName;
            printConfig.PrinterName = PrinterName;
            printConfig.MultiPrinterNames = MultiPrinterNames;
            printConfig.IsMultiPrint = templateDocument.IsMultiPrint;
            printConfig.PaperHeight = PosPrintConfig.Instance.PaperHeight;
            printConfig.IsUsePaperHeight = PosPrintConfig.Instance.IsUsePaperHeight;
            return printConfig;
        }

        private List<Object> GetPrintTextAndImage()
        {
            FillDataContext context = new FillDataContext();

            context.ConnectionString = ConnectionString;

            List<Object> printTextAndImageList = templateDocument.GetPrintTextAndImage(context);

            return printTextAndImageList;
        }

        private void PrintText(String printText)
        {
            TextPrintControlV2 textPrintControlV2 = new TextPrintControlV2();
            textPrintControlV2.Print(printerName, printText, GetPrintConfig());
        }

        private void PrintMTText(String printText)
        {
            MTPrintControl mtPrintControl = new MTPrintControl();
            PrintConfig mtPrintConfig = GetPrintConfig();
            // The cast to int drops any fractional part of the configured font size.
            mtPrintControl.FontSize = (int)mtPrintConfig.PrintFontSize;
            Logger.WriteLine("MT打印字体:" + mtPrintControl.FontSize);
            // The MT and DIGI controls receive only the text. No printer name or PrintConfig is
            // passed to their Print methods.
            mtPrintControl.Print(printText);
        }

        private void PrintDIGIText(String printText)
        {
            DIGIPrintControl digiPrintControl = new DIGIPrintControl();
            digiPrintControl.Print(printText);
        }

        private void PrintESCText(List<Object> printTextAndImageList)
        {
            ESCPrintControl escPrintControl = new ESCPrintControl();

            PrintConfig escPrintConfig = GetPrintConfig();

            escPrintControl.Print(printTextAndImageList, escPrintConfig);

        }

        /// <summary>
        /// 直接打开钱箱接口函数
        /// </summary>
        public void ESCOpenCashbox()
        {
            ESCPrintControl escPrintControl = new ESCPrintControl();
            // The printer name is read from the POSPrinter application setting, not from
            // PrinterName, so this method needs no loaded template.
            escPrintControl.OpenCashbox(ConfigurationManager.AppSettings["POSPrinter"]);
        }

        private String GetPrintText()
        {
            FillDataContext context = new FillDataContext();

            context.ConnectionString = ConnectionString;

            String printText = templateDocument.GetPrintText(context);

            return printText;
        }

        private void SetParameters()
        {
            // Every entry is copied into the template under its own key, with the stored value
            // passed unchanged.
            foreach (string parameter in Parameters.Keys)
            {
                object value = Parameters[parameter];
                templateDocument.SetParameter(parameter, value);
            }
            if (templateDocument.Name != "LSDPrintLabel" && templateDocument.Name != "LSDPrintKitchen")
            {
                // Every template except the two named above gets a PrintCount computed from the
                // connection string and the full parameter table. It is set after the loop, so it
                // is the later of the two calls if the caller also passed PrintCount.
                templateDocument.SetParameter("PrintCount", PrintCountRecorder.GetPrintCount(ConnectionString, Parameters));
            }

            if (templateDocument.TempPrintMode != PrintMode.Default)
            {
                // This writes the field, so the template's mode stays in effect for later Print
                // calls on the same instance.
                printMode = templateDocument.TempPrintMode;
            }
        }

        private List<System.Drawing.Image> GetPrintImages()
        {
            FillDataContext context = new FillDataContext();

            context.ConnectionString = ConnectionString;

            List<System.Drawing.Image> printImageList = templateDocument.GetPrintImages(context);

            return printImageList;
        }

        private List<Object> GetPosPrintImages()
        {
            FillDataContext context = new FillDataContext();

            context.ConnectionString = ConnectionString;

            List<Object> printImageList = templateDocument.GetPosPrintImages(context);

            return printImageList;
        }


        private void LoadTemplateDocument()
        {
            // A template is loaded only when none is set, so an assigned or previously loaded
            // TemplateDocument is used as it is.
            if (templateDocument == null)
            {
                // The returned entry supplies only a file name and flags. A new TemplateDocument
                // is built from those values and loads itself, instead of the returned instance
                // being used.
                TemplateDocument tempateDocument = TemplateManager.Instance.GetTemplateDocument(TemplateName);

                if (tempateDocument == null)
                {
                    // An unknown template name throws ArgumentException, with the name formatted
                    // into the resource message.
                    throw new ArgumentException(String.Format(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0005, TemplateName));
                }

                templateDocument = new TemplateDocument();
                templateDocument.Name = TemplateName;
                templateDocument.FileName = tempateDocument.FileName;

                templateDocument.IsPosPrint = tempateDocument.IsPosPrint;

                templateDocument.IsMultiPrint = tempateDocument.IsMultiPrint;
                templateDocument.IsPrintLabel = tempateDocument.IsPrintLabel;
                templateDocument.TempPrintMode = tempateDocument.TempPrintMode;
                templateDocument.ReportDataSourceManager = ReportDataSourceManager;
                templateDocument.Load();
            }
        }

        private void PosPrintImage(List<Object> printImageList)
        {
            // Printing is raised before the control runs. Printed is raised only after Print
            // returns normally, so an exception from the control skips it.
            FirePrinting();

            ImagePrintControl imagePrintControl = new ImagePrintControl();
            PrintConfig printConfig = GetPrintConfig();
            imagePrintControl.Print(printImageList, printConfig);

            FirePrinted();
        }

        private void PrintImage(List<System.Drawing.Image> printImageList)
        {
            FirePrinting();

            ImagePrintControl imagePrintControl = new ImagePrintControl();
            PrintConfig printConfig = GetPrintConfig();
            imagePrintControl.Print(printImageList, printConfig);

            FirePrinted();
        }

        private void FirePrinted()
        {
            // The delegate stays null while no handler is subscribed, so the check avoids a
            // NullReferenceException.
            if (printed != null)
            {
                printed(this, new EventArgs());
            }
        }

        private void FirePrinting()
        {
            if (printing != null)
            {
                printing(this, new EventArgs());
            }
        }

        public void Print(String templateName, Hashtable paramters)
        {
            // The caller's table replaces Parameters instead of being merged into it.
            parameters = paramters;
            TemplateName = templateName;
            Print();
        }
    }
}
