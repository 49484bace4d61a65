/*
 * Reads POS print settings from a mapped .NET configuration file and turns them into template,
 * data-source, image and font paths and printer values for the rest of the print code. The file is
 * found through TemplateDirectory, which the running application's own appSettings can override,
 * and a copy under the "Custom" subfolder is preferred when one exists. Most getters re-read the
 * loaded settings on each access and fall back to a built-in default when a key is missing, and
 * often when it cannot be parsed. Setters change only the in-memory configuration until Save
 * writes it out, and a separate Hashtable holds extra runtime values added through AddSettings.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Printing;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using UFIDA.Retail.Utility;
using UFIDA.Retail.PosPrint.Utility;
using Logger = UFIDA.Retail.PosPrint.Utility.Logger;
using System.Globalization;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// Single shared holder of print settings; callers reach it through Instance, because the
    /// constructor is private.
    /// </summary>
    public class PosPrintConfig
    {

        #region 构造方法

        private static PosPrintConfig _instance;
        /// <summary>
        /// Builds the instance on first access, so the config file is located and opened at that
        /// moment. Later reads reuse the same loaded configuration, and edits to the file made
        /// after that are not picked up.
        /// </summary>
        public static PosPrintConfig Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new PosPrintConfig();
                }
                return _instance;
            }
        }
        #endregion
        /// <summary>
        /// Configuration loaded by the constructor from the mapped file; every getter and setter
        /// except TemplateDirectory reads or writes through it.
        /// </summary>
        System.Configuration.Configuration configuration;
        /// <summary>
        /// Chooses which config file to open: the copy in the "Custom" subfolder of
        /// TemplateDirectory if it exists, otherwise the one directly in TemplateDirectory.
        /// </summary>
        private PosPrintConfig()
        {
            ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
            try
            {
                // The folder name is written out here instead of using CustomTemplateDirectory,
                // because that property reads configuration, which is still null at this point.
                string dir = "Custom";
                string currentDir = Path.Combine(TemplateDirectory,dir);
                if (File.Exists(Path.Combine(currentDir, ApplicationConstants.ConfigFileName)))
                {
                    fileMap.ExeConfigFilename = Path.Combine(currentDir, ApplicationConstants.ConfigFileName);
                }
                else
                {
                    fileMap.ExeConfigFilename = Path.Combine(TemplateDirectory, ApplicationConstants.ConfigFileName);
                }
                // OpenMappedExeConfiguration with ConfigurationUserLevel.None loads the file named
                // by ExeConfigFilename, and that loaded object is what Save later writes back.
                configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                Logger.WriteLine(ex.Source);
                Logger.WriteLine(ex.StackTrace);
                // After logging the failure, this retries with the base template folder's file; an
                // exception from the retry is not caught and leaves the constructor.
                fileMap.ExeConfigFilename = Path.Combine(TemplateDirectory, ApplicationConstants.ConfigFileName);
                configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None); 
            }
        }

        /// <summary>
        /// 模板所在目录
        /// </summary>
        public string TemplateDirectory
        {
            // Reads posPrintTemplateDirectory from the application's own config through
            // ConfigurationManager.AppSettings, not from the mapped file, so the mapped file
            // cannot move its own location.
            get
            {
                //缺省和默认路径配置名称
                string defaultTemplateDirectory = @"..\Data\Xml\Template";

                if (ConfigurationManager.AppSettings["posPrintTemplateDirectory"]!=null)
                {
                    defaultTemplateDirectory = ConfigurationManager.AppSettings["posPrintTemplateDirectory"];
                }

                // A relative setting is joined to the startup folder, so the default gives
                // StartupPath\..\Data\Xml\Template without normalising the "..". An absolute
                // setting makes Path.Combine return that setting unchanged.
                string templateDirectory = Path.Combine(Application.StartupPath, defaultTemplateDirectory);
                return templateDirectory;
            }
        }

        /// <summary>
        /// 模板文件自定义目录维护后路径
        /// </summary>
        public string TemplateListFilePath
        {
            get
            {
                string templateList = "TemplateList.xml";

                // The templateListFileName key overrides the default file name "TemplateList.xml";
                // the result is always under TemplateDirectory and is not checked for existence.
                if (configuration.AppSettings.Settings["templateListFileName"] != null)
                {
                    templateList = configuration.AppSettings.Settings["templateListFileName"].Value;
                }

                string templateDirectory = Path.Combine(TemplateDirectory, templateList);
                return templateDirectory;
            }
        }

        /// <summary>
        /// 模板文件自定义目录路径
        /// </summary>
        public string TemplateListCustomFilePath
        {
            get
            {
                CultureInfo requestProfile = new CultureInfo(SysPara.GetString("UICultureName"));

                string templateList = "TemplateList.xml";

                if (configuration.AppSettings.Settings["templateListFileName"] != null)
                {
                    templateList = configuration.AppSettings.Settings["templateListFileName"].Value;
                }

             
                // Same file name as TemplateListFilePath, but placed under CustomTemplateDirectory
                // instead of the base template folder.
                string templateDirectory = Path.Combine(CustomTemplateDirectory, templateList);
                return templateDirectory;
            }
        }


        /// <summary>
        /// 模板数据源目录
        /// </summary>
        public string DataSourceListDirectory
        {
            get
            {
                // The default file name and the dataSouceListFileName key keep the "Souce"
                // spelling, so the file and key on disk must be spelled the same way.
                string sourceList = "DataSouceList.xml";

                if (configuration.AppSettings.Settings["dataSouceListFileName"] != null)
                {
                    sourceList = configuration.AppSettings.Settings["dataSouceListFileName"].Value;
                }

                string sourceFileName = sourceList;

                // The result is returned whether or not the file exists.
                string path = Path.Combine(TemplateDirectory, sourceList);
                if (!File.Exists(path))
                {
                    path = Path.Combine(TemplateDirectory, sourceFileName);
                }

                return path;
            }
        }

        /// <summary>
        /// 模板数据源自定义目录
        /// </summary>
        public string DataSourceListCustomDirectory
        {
            get
            {
                string sourceList = "DataSouceList.xml";

                if (configuration.AppSettings.Settings["dataSouceListFileName"] != null)
                {
                    sourceList = configuration.AppSettings.Settings["dataSouceListFileName"].Value;
                }

                // For any UI culture other than zh-CN (compared ignoring case), the configured
                // name is replaced by a culture-specific one. For example, "en-US" gives
                // "DataSouceList_en-US.xml", so the dataSouceListFileName setting applies only
                // under zh-CN.
                if (!SysPara.GetString("UICultureName").Equals("zh-CN", StringComparison.CurrentCultureIgnoreCase)) 
                {
                    sourceList = string.Format("DataSouceList_{0}.xml", SysPara.GetString("UICultureName"));
                }

                // Unlike DataSourceListDirectory, this path is built under
                // CustomTemplateDirectory.
                string path = Path.Combine(CustomTemplateDirectory, sourceList);
              
                return path;
            }
        }


        /// <summary>
        /// 自定义模板所在路径;
        /// </summary>
        public string CustomTemplateDirectory
        {
            get
            {
                string customDirectory = "Custom";

                // The customTemplateDirectory key renames the custom folder for all Custom* paths.
                // The constructor, however, always looks for the config file in "Custom", so
                // renaming this does not move where that file is searched for.
                if (configuration.AppSettings.Settings["customTemplateDirectory"] != null)
                {
                    customDirectory = configuration.AppSettings.Settings["customTemplateDirectory"].Value;
                }
     
                string templateDirectory = Path.Combine(TemplateDirectory, customDirectory);
                return templateDirectory;
            }
        }

        /// <summary>
        /// 模板参数所在目录
        /// </summary>
        public string TemplateParameterDirectory
        {
            get
            {
                // The file name "TemplateParameter.xml" is fixed here, and the result is a file
                // path despite the property name.
                string path = Path.Combine(TemplateDirectory, "TemplateParameter.xml");
                return path;
            }
        }

        /// <summary>
        /// 图片所在目录
        /// </summary>
        public string ImageDirectory
        {
            get
            {
                // The imageDirectory key defaults to "Images"; a relative value is resolved under
                // TemplateDirectory.
                string imageDirectory = "Images";
                if (configuration.AppSettings.Settings["imageDirectory"] != null)
                {
                    imageDirectory = configuration.AppSettings.Settings["imageDirectory"].Value;
                }
     
                string path = Path.Combine(TemplateDirectory, imageDirectory);
                return path;
            }
        }
        /// <summary>
        /// 基础模板目录
        /// </summary>
        public string BaseTemplateDirectory
        {
            get
            {
                // Returns the path of the base template file, "Common.xml" by default, even though
                // the property name says directory.
                string baseTemplate = "Common.xml";

                if (configuration.AppSettings.Settings["baseTemplate"]!=null)
                {
                    baseTemplate = configuration.AppSettings.Settings["baseTemplate"].Value;
                }
   
                string path = Path.Combine(TemplateDirectory, baseTemplate);
                return path;
            }
        }

        /// <summary>
        /// Path of the file named by notePrintCount, defaulting to "NotePrintCount.xml" in
        /// TemplateDirectory; the result is not checked for existence.
        /// </summary>
        public string NotePrintCountFilePath
        {
            get
            {
                string notePrintCount = "NotePrintCount.xml";

                if (configuration.AppSettings.Settings["notePrintCount"] != null)
                {
                    notePrintCount = configuration.AppSettings.Settings["notePrintCount"].Value;
                }
     
                string templateDirectory = Path.Combine(TemplateDirectory, notePrintCount);
                return templateDirectory;
            }
        }

        /// <summary>
        /// 是否使用表格
        /// </summary>
        public bool AdvancedMode
        {
            // Convert.ToBoolean accepts only "true" or "false" in any case, so a value such as "1"
            // or "yes" throws, is swallowed, and gives false.
            get
            {
                bool can = false;
                try
                {
                    if (configuration.AppSettings.Settings["advancedMode"] != null)
                    {
                        can = Convert.ToBoolean(configuration.AppSettings.Settings["advancedMode"].Value);
                    }
                }
                catch
                {
                }

                return can;
            }
        }

        /// <summary>
        /// 切纸指令;以字节表示，以逗号隔开，如：27,105
        /// </summary>
        public byte[] CutCommandBytes
        {
            // Unlike most getters here, the parsing is not guarded. An empty value, a non-number
            // or a number above 255 throws out of this property, because Convert.ToByte rejects
            // them.
            get
            {
                string cutCommand = "27,105";
                if (configuration.AppSettings.Settings["cutCommand"] != null)
                {
                    cutCommand = configuration.AppSettings.Settings["cutCommand"].Value;
                }

                List<byte> bytes = new List<byte>();
                // Each comma-separated item becomes one byte in order, so the default "27,105"
                // yields the two-byte array {27, 105}. Spaces around items are allowed by
                // Convert.ToByte, but empty items such as "27,,105" throw.
                foreach (string s in cutCommand.Split(new char[] { ',' }))
                {
                    bytes.Add(Convert.ToByte(s));
                }
                byte[] command = bytes.ToArray();
        
                return command;
            }
        }

        /// <summary>
        /// Raw text form of the same cutCommand key that CutCommandBytes parses. Assigning here
        /// changes what CutCommandBytes returns on its next read, without checking the format.
        /// </summary>
        public string CutCommand
        {
            get
            {
                string cutCommand = "27,105";
                if (configuration.AppSettings.Settings["cutCommand"] != null)
                {
                    cutCommand = configuration.AppSettings.Settings["cutCommand"].Value;
                }
                return cutCommand;
            }
            // Like every setter in this class, this updates the existing key or adds it, and it
            // reaches disk only when Save is called.
            set
            {
                if (configuration.AppSettings.Settings["cutCommand"] != null)
                {
                    configuration.AppSettings.Settings["cutCommand"].Value = value;
                }
                else
                {
                    configuration.AppSettings.Settings.Add("cutCommand", value);
                }
            }
        }

        /// <summary>
        /// Number of lines from the linesBeforeCut key, defaulting to 0; a value that
        /// Convert.ToInt32 rejects also gives 0.
        /// </summary>
        public int LinesBeforeCut
        {
            get
            {
                int lines = 0;
                try
                {
                    if (configuration.AppSettings.Settings["linesBeforeCut"] != null)
                    {
                        lines = Convert.ToInt32(configuration.AppSettings.Settings["linesBeforeCut"].Value);
                    }
                }
                catch
                {
                }

                return lines;
            }
            // Stores value.ToString(); for an int this always parses back through the getter.
            set
            {
                if (configuration.AppSettings.Settings["linesBeforeCut"] != null)
                {
                    configuration.AppSettings.Settings["linesBeforeCut"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("linesBeforeCut", value.ToString());
                }
            }
        }

        /// <summary>
        /// 打印字体
        /// </summary>
        public string PrintFontFamily
        {
            // Default font name used when printFontFamily is absent; the name is not checked
            // against installed fonts here.
            get
            {
                string fontFamily = "宋体";
                if (configuration.AppSettings.Settings["printFontFamily"] != null)
                {
                    fontFamily = configuration.AppSettings.Settings["printFontFamily"].Value;
                }
                return fontFamily;
            }
            set
            {
                if (configuration.AppSettings.Settings["printFontFamily"] != null)
                {
                    configuration.AppSettings.Settings["printFontFamily"].Value = value;
                }
                else
                {
                    configuration.AppSettings.Settings.Add("printFontFamily", value);
                }
            }
        }

        /// <summary>
        /// 打印纸张名称
        /// </summary>
        public string PaperName
        {
            // Paper name from the paperName key; an empty string means the key is absent.
            get
            {
                string paperName = string.Empty;
                if (configuration.AppSettings.Settings["paperName"] != null)
                {
                    paperName = configuration.AppSettings.Settings["paperName"].Value;
                }
                return paperName;
            }
            set
            {
                if (configuration.AppSettings.Settings["paperName"] != null)
                {
                    configuration.AppSettings.Settings["paperName"].Value = value;
                }
                else
                {
                    configuration.AppSettings.Settings.Add("paperName", value);
                }
            }
        }

        /// <summary>
        /// Same pattern as PrintFontFamily, but on the separate commonPrintFontFamily key, so the
        /// two fonts are set independently.
        /// </summary>
        public string CommonPrintFontFamily
        {
            get
            {
                string fontFamily = "宋体";
                if (configuration.AppSettings.Settings["commonPrintFontFamily"] != null)
                {
                    fontFamily = configuration.AppSettings.Settings["commonPrintFontFamily"].Value;
                }
                return fontFamily;
            }
            set
            {
                if (configuration.AppSettings.Settings["commonPrintFontFamily"] != null)
                {
                    configuration.AppSettings.Settings["commonPrintFontFamily"].Value = value;
                }
                else
                {
                    configuration.AppSettings.Settings.Add("commonPrintFontFamily", value);
                }
            }
        }

        /// <summary>
        /// 每英寸字节数
        /// </summary>
        public float LetterFixel
        {
            // Reads the "letterPixel" key despite the property's name, and defaults to 8. It has
            // no setter, so it can only be changed by editing the file.
            get
            {
                float f = 8;
                try
                {
                    if (configuration.AppSettings.Settings["letterPixel"] != null)
                    {
                        // Convert.ToSingle parses with the current culture. For example, "7.5" in
                        // a culture that uses a comma as its decimal mark throws and leaves the
                        // default.
                        f = Convert.ToSingle(configuration.AppSettings.Settings["letterPixel"].Value);
                    }
                }
                catch
                {
                }
                return f;
            }
        }

        /// <summary>
        /// 打印字号
        /// </summary>
        public float PrintFontSize
        {
            get
            {
                // Default size 12 is kept when the key is missing or its value does not parse as a
                // float.
                float f = 12;
                try
                {
                    if (configuration.AppSettings.Settings["printFontSize"] != null)
                    {
                        f = Convert.ToSingle(configuration.AppSettings.Settings["printFontSize"].Value);
                    }
                }
                catch
                {
                }
                return f;
            }
            // value.ToString() formats with the current culture, which matches the
            // culture-dependent parse in the getter when both run under the same culture.
            set
            {
                if (configuration.AppSettings.Settings["printFontSize"] != null)
                {
                    configuration.AppSettings.Settings["printFontSize"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("printFontSize", value.ToString());
                }
            }
        }
        public float CommonPrintFontSize
        {
            // Separate key from PrintFontSize with the same default of 12, so the common font size
            // is read and written independently.
            get
            {
                float f = 12;
                try
                {
                    if (configuration.AppSettings.Settings["commonPrintFontSize"] != null)
                    {
                        f = Convert.ToSingle(configuration.AppSettings.Settings["commonPrintFontSize"].Value);
                    }
                }
                catch
                {
                }
                return f;
            }
            set
            {
                if (configuration.AppSettings.Settings["commonPrintFontSize"] != null)
                {
                    configuration.AppSettings.Settings["commonPrintFontSize"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("commonPrintFontSize", value.ToString());
                }
            }
        }

        /// <summary>
        /// 每个字符宽度
        /// </summary>
        public float LetterWidth
        {
            // Character width from letterWidth, default 7. Parsing and writing follow the same
            // culture rules as PrintFontSize.
            get
            {
                float f = 7;
                try
                {
                    if (configuration.AppSettings.Settings["letterWidth"] != null)
                    {
                        f = Convert.ToSingle(configuration.AppSettings.Settings["letterWidth"].Value);
                    }
                }
                catch
                {
                }
                return f;
            }
            set
            {
                if (configuration.AppSettings.Settings["letterWidth"] != null)
                {
                    configuration.AppSettings.Settings["letterWidth"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("letterWidth", value.ToString());
                }
            }
        }

        public float CommonLetterWidth
        {
            // Reads commonLetterWidth, the counterpart of LetterWidth for the common font, with
            // the same default of 7.
            get
            {
                float f = 7;
                try
                {
                    if (configuration.AppSettings.Settings["commonLetterWidth"] != null)
                    {
                        f = Convert.ToSingle(configuration.AppSettings.Settings["commonLetterWidth"].Value);
                    }
                }
                catch
                {
                }
                return f;
            }
            set
            {
                if (configuration.AppSettings.Settings["commonLetterWidth"] != null)
                {
                    configuration.AppSettings.Settings["commonLetterWidth"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("commonLetterWidth", value.ToString());
                }
            }
        }

        /// <summary>
        /// 纸张长度
        /// </summary>
        public int PaperHeight
        {
            // Paper height from paperHeight, defaulting to 6000 when the key is absent or not a
            // valid Int32.
            get
            {
                int h = 6000;
                try
                {
                    if (configuration.AppSettings.Settings["paperHeight"] != null)
                    {
                        h = Convert.ToInt32(configuration.AppSettings.Settings["paperHeight"].Value);
                    }
                }
                catch
                {
                }
                return h;
            }
            set
            {
                if (configuration.AppSettings.Settings["paperHeight"] != null)
                {
                    configuration.AppSettings.Settings["paperHeight"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("paperHeight", value.ToString());
                }
            }
        }
        public bool IsUsePaperHeight
        {
            // Flag from isUsePaperHeight, default false. The setter writes bool.ToString(), which
            // gives "True" or "False", and Convert.ToBoolean reads either back correctly.
            get
            {
                bool r = false;
                try
                {
                    if (configuration.AppSettings.Settings["isUsePaperHeight"] != null)
                    {
                        r = Convert.ToBoolean(configuration.AppSettings.Settings["isUsePaperHeight"].Value);
                    }
                }
                catch
                {
                }
                return r;
            }
            set
            {
                if (configuration.AppSettings.Settings["isUsePaperHeight"] != null)
                {
                    configuration.AppSettings.Settings["isUsePaperHeight"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("isUsePaperHeight", value.ToString());
                }
            }
        }

        /// <summary>
        /// 打印模式
        /// </summary>
        public PrintMode PrintMode
        {
            get
            {
                // A missing key or any text that matches none of the cases below leaves
                // TextAndImage.
                PrintMode m = PrintMode.TextAndImage;
                if (configuration.AppSettings.Settings["printMode"] != null)
                {
                    string s = configuration.AppSettings.Settings["printMode"].Value;
                    // Matching is case-insensitive through ToLower, so "ESC", "Esc" and "esc" all
                    // select PrintMode.ESC.
                    switch (s.ToLower())
                    {
                        case "text":
                            m = PrintMode.Text;
                            break;
                        case "image":
                            m = PrintMode.Image;
                            break;
                        case "textandimage":
                            m = PrintMode.TextAndImage;
                            break;
                        case "esc":
                            m = PrintMode.ESC;
                            break;
                        case "mt":
                            m = PrintMode.MT;
                            break;
                        case "digi":
                            m = PrintMode.DIGI;
                            break;
                    }
                }
                return m;
            }
            // Writes the enum member name, such as "TextAndImage" or "DIGI", which the getter
            // lowercases to "textandimage" or "digi", so every mode listed in the getter
            // round-trips.
            set
            {
                if (configuration.AppSettings.Settings["printMode"] != null)
                {
                    configuration.AppSettings.Settings["printMode"].Value = value.ToString();
                }
                else
                {
                    configuration.AppSettings.Settings.Add("printMode", value.ToString());
                }
            }
        }

        /// <summary>
        /// 忽略模板条件
        /// </summary>
        public bool IgnoreTemplateCondition
        {
            // Flag from ignoreTemplateCondition, read-only here. It is false when the key is
            // missing or not "true" or "false".
            get
            {
                bool r = false;
                try
                {
                    if (configuration.AppSettings.Settings["ignoreTemplateCondition"] != null)
                    {
                        r = Convert.ToBoolean(configuration.AppSettings.Settings["ignoreTemplateCondition"].Value);
                    }
                }
                catch
                {
                }
                return r;
            }
        }

        /// <summary>
        /// Writes the loaded configuration, including all setter changes, back to the file the
        /// constructor opened, which may be the Custom copy.
        /// </summary>
        public void Save()
        {
            configuration.Save();
        }



        /// <summary>
        /// Merges runtime values into the in-memory table only; these never go to the config file.
        /// A null table is ignored, and a key already present keeps its first value because
        /// existing entries are never overwritten.
        /// </summary>
        public void AddSettings(Hashtable parameters)
        {
            if (parameters == null)
            {
                return;
            }
            foreach (object key in parameters.Keys)
            {
                // Checking before adding avoids the ArgumentException that Hashtable.Add throws
                // for a duplicate key, and it is what makes the first value win.
                if(!_settings.Contains(key))
                {
                    _settings.Add(key, parameters[key]);
                }
            }
        }
        /// <summary>
        /// The Hashtable indexer returns null for a missing key, so callers get null instead of an
        /// exception.
        /// </summary>
        public object GetSetting(string parameterName)
        {
            return _settings[parameterName];
        }
        /// <summary>
        /// Process-wide table of extra values shared through the singleton, separate from the
        /// appSettings in configuration.
        /// </summary>
        private Hashtable _settings = new Hashtable();
        public Hashtable Settings
        {
            get
            {
                return _settings;
            }
            // Replaces the whole table, so values added earlier through AddSettings are dropped
            // unless the new table contains them.
            set
            {
                _settings = value;
            }
        }
    }
}
