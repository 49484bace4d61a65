/*
 * Wraps an ActiveX POS printer control in one shared UserControl and sends plain text through it.
 * Instance creates the control on first use. If construction throws, it registers the COM
 * components and tries once more, letting a second failure propagate. Print sends text through
 * POSPrint. If that fails, Print registers msxml4.dll from the system directory when the file
 * exists, retries once, and only logs a second error.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.IO;

namespace UFIDA.Retail.PosPrint.Utility
{
    public class TextPosPrintControl : UserControl
    {
        /// <summary>
        /// Set only by Instance. The private constructor stops other code from creating more
        /// instances.
        /// </summary>
        private static TextPosPrintControl _instance;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码

        /// <summary> 
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TextPosPrintControl));
            this.axPOSPrinter = new AxUFPOSPrintCtl.AxPOSPrinter();
            ((System.ComponentModel.ISupportInitialize)(this.axPOSPrinter)).BeginInit();
            this.SuspendLayout();
            // 
            // axPOSPrinter1
            // 
            this.axPOSPrinter.Enabled = true;
            this.axPOSPrinter.Location = new System.Drawing.Point(43, 60);
            this.axPOSPrinter.Name = "axPOSPrinter1";
            this.axPOSPrinter.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axPOSPrinter1.OcxState")));
            this.axPOSPrinter.Size = new System.Drawing.Size(75, 23);
            this.axPOSPrinter.TabIndex = 0;
            // 
            // TextPosPrintControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.axPOSPrinter);
            this.Name = "TextPosPrintControl";
            ((System.ComponentModel.ISupportInitialize)(this.axPOSPrinter)).EndInit();
            this.ResumeLayout(false);

        }

        private System.ComponentModel.IContainer components;
        private AxUFPOSPrintCtl.AxPOSPrinter axPOSPrinter;

        #endregion

        private TextPosPrintControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// When msxml2.dll exists in the system directory, registers it and then the two OCX files
        /// from the application folder. Otherwise it shows an error and registers nothing.
        /// Registration errors are logged and shown to the user, not thrown.
        /// </summary>
        public static void RegsvrComponent()
        {
            try
            {
                string msxmlFile = @"msxml2.dll";
                string msxmlPath = Path.Combine(Environment.SystemDirectory, msxmlFile);
                string appPath = Application.StartupPath;
                if (File.Exists(msxmlPath))
                {
                    ComponentHelper.Register(msxmlPath);
                    ComponentHelper.Register(Path.Combine(appPath, "PrintControl.ocx"));
                    ComponentHelper.Register(Path.Combine(appPath, "UFPOSPrintCtl.ocx"));
                }
                else
                {
                    RetailMessageBox.ShowError("作为POS打印组件一部分的 msxml2.dll 文件不存在，请重新安装POS系统！");
                    return;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError("作为POS打印组件一部分的 msxml2.dll 文件可能没有成功注册或服务未开启，请用管理员权限登录并重启服务");
            }
        }


        public static TextPosPrintControl Instance
        {
            get
            {
                if (_instance == null)
                {
                    try
                    {
                        _instance = new TextPosPrintControl();
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine("POS打印组件发生错误，开始尝试重新注册组件：" + ex.Message);
                        RegsvrComponent();
                        // Not wrapped in a catch, so if registering did not help, the exception
                        // reaches the caller and _instance stays null, and the next call tries
                        // again.
                        _instance = new TextPosPrintControl();
                    }
                }
                return _instance;
            }
        }

        /// <summary>
        /// Opens the named printer, sends the text and closes the printer on every call. An
        /// exception from any step reaches the caller, and Print handles it.
        /// </summary>
        public void POSPrint(string printerName, string printText)
        {
            Logger.WriteLine(printerName);
            Logger.WriteLine(printText);
            Logger.WriteLine(this.axPOSPrinter.CreateDate());
            axPOSPrinter.OpenPOSPrinter(printerName);
            axPOSPrinter.PrintText(printText);
            axPOSPrinter.ClosePOSPrinter();
        }

        public void Print(string printerName, string printText)
        {
            try
            {
                POSPrint(printerName, printText);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);

                try
                {
                    string msxmlFile = @"msxml4.dll";

                    string msxmlPath = Path.Combine(Environment.SystemDirectory, msxmlFile);
                    // Without msxml4.dll the user sees an error and no retry is made.
                    if (!File.Exists(msxmlPath))
                    {
                        RetailMessageBox.ShowError("POS打印组件错误，无法正常打印，请联系IT支持人员解决！");
                        return;
                    }
                    ComponentHelper.Register(msxmlPath);

                    POSPrint(printerName, printText);
                }
                catch(Exception exx)
                {
                    Logger.WriteLine(exx.Message);
                }
            }
        }
    }
}
