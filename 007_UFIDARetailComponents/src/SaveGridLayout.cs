/*
 * Builds the file paths under which a grid's layout settings are saved, per operator and per
 * template. The default and user path builders assemble the same parts, and differ only by a
 * "_Default" marker. The parts are the system decimal-digit settings, a hash of the grid's column
 * names, captions and hidden flags, an MD5 of the template XML file, and the "ItemCDefDigits"
 * setting. Changing any of these yields a new path, so a layout stored under the old path is no
 * longer found.
 */
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Security.Cryptography;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    public class SaveGridLayout
    {
        /// <summary>
        /// Both path builders read the template XML file to hash it, so a missing file makes this
        /// throw instead of returning a path.
        /// </summary>
        public static string GetDefaultConfigFilePath(ExUltraGrid ultraGrid, string strTemplateDirectory, string strTemplateName, string strGridName)
        {
            string sDataPath = Tools.GetStringSysPara("DataPath");
			string operatorName = Tools.GetStringSysPara("OperatorName");
			// An empty operator name falls back to the "SYSTEM" folder, so layouts saved without a
			// logged-in operator share one folder.
			if(string.IsNullOrEmpty(operatorName) == true)
			{
				operatorName = "SYSTEM";
            }
			string strPriceDecimalDigits = Tools.GetStringSysPara("PriceDecimalDigits");
			string strMoneyDecimalDigits = Tools.GetStringSysPara("MoneyDecimalDigits");
			string strQuantityDecimalDigits = Tools.GetStringSysPara("QuantityDecimalDigits");
            string columnNamesHashcode = GetColumnNamesHashcode(ultraGrid.BandsList);
            string configFileHashcode = GetConfigFileHashcode(strTemplateDirectory, strTemplateName);
            string fireItem = SysPara.GetString("ItemCDefDigits");
			string configPath = string.Empty;
			if(string.IsNullOrEmpty(strGridName))
			{
				configPath = string.Format("{0}\\xml\\{1}\\{2}\\{3}_Default_{4}_{5}_{6}_{7}_{8}_{9}.conf", sDataPath, strTemplateDirectory, operatorName, strTemplateName, strPriceDecimalDigits, strMoneyDecimalDigits, strQuantityDecimalDigits, columnNamesHashcode, configFileHashcode, fireItem);
			}
			else
			{
				configPath = string.Format("{0}\\xml\\{1}\\{2}\\{3}_Default_{4}_{5}_{6}_{7}_{8}_{9}_{10}.conf", sDataPath, strTemplateDirectory, operatorName, strTemplateName, strGridName, strPriceDecimalDigits, strMoneyDecimalDigits, strQuantityDecimalDigits, columnNamesHashcode, configFileHashcode, fireItem);
			}
			
			return configPath;
			    	
        }
        /// <summary>
        /// Builds the same path as GetDefaultConfigFilePath, but with no "_Default" marker after
        /// the template name.
        /// </summary>
        public static string GetConfigFilePath(ExUltraGrid ultraGrid, string strTemplateDirectory, string strTemplateName, string strGridName)
        {
        	string sDataPath = Tools.GetStringSysPara("DataPath");
			string operatorName = Tools.GetStringSysPara("OperatorName");
			if(string.IsNullOrEmpty(operatorName) == true)
			{
				operatorName = "SYSTEM";
            }
			string strPriceDecimalDigits = Tools.GetStringSysPara("PriceDecimalDigits");
			string strMoneyDecimalDigits = Tools.GetStringSysPara("MoneyDecimalDigits");
			string strQuantityDecimalDigits = Tools.GetStringSysPara("QuantityDecimalDigits");
            string columnNamesHashcode = GetColumnNamesHashcode(ultraGrid.BandsList);
            string configFileHashcode = GetConfigFileHashcode(strTemplateDirectory, strTemplateName);
            string fireItem = SysPara.GetString("ItemCDefDigits");
			string configPath = string.Empty;
			if(string.IsNullOrEmpty(strGridName))
			{
				configPath = string.Format("{0}\\xml\\{1}\\{2}\\{3}_{4}_{5}_{6}_{7}_{8}_{9}.conf", sDataPath, strTemplateDirectory, operatorName, strTemplateName, strPriceDecimalDigits, strMoneyDecimalDigits, strQuantityDecimalDigits, columnNamesHashcode, configFileHashcode, fireItem);
			}
			else
			{
				configPath = string.Format("{0}\\xml\\{1}\\{2}\\{3}_{4}_{5}_{6}_{7}_{8}_{9}_{10}.conf", sDataPath, strTemplateDirectory, operatorName, strTemplateName, strGridName, strPriceDecimalDigits, strMoneyDecimalDigits, strQuantityDecimalDigits, columnNamesHashcode, configFileHashcode, fireItem);
			}
			
			return configPath;
			
        }
        private static string GetConfigFileHashcode(string strTemplateDirectory, string strTemplateName)
        {
            string fileName = string.Format(@"{0}\Xml\{1}\{2}.xml", Tools.GetStringSysPara("DataPath"), strTemplateDirectory, strTemplateName);
            // FileShare.ReadWrite lets the template be read for hashing while another handle has
            // it open for writing.
            using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                MD5 md5 = MD5.Create();
                byte[] hash = md5.ComputeHash(fs);
                string base64Hash = System.Convert.ToBase64String(hash);
                // Base64 output may contain '/', which would split the file name into folders, so
                // it is replaced with '$'.
                base64Hash = base64Hash.Replace("\\", "$");
                base64Hash = base64Hash.Replace("/", "$");
                return base64Hash;
            }
        }
         private static string GetColumnNamesHashcode(List<UltraGridFieldCollection> band)
        {
            // A null or empty band list gives an empty column hash. The path then holds two
            // underscores in a row at that place.
            if (band == null || band.Count == 0)
            {
                return string.Empty;
            }

            string columnNamesString = string.Empty;

            for (int i = 0; i < band.Count; i++)
            {
                foreach (UltraGridField column in band[i])
                {
                    // Each column adds "|MappingName#Caption#Hidden", so renaming, re-captioning,
                    // hiding or reordering a column changes the hash.
                    columnNamesString += "|" + column.MappingName + "#" + column.Caption + "#" + column.Hidden.ToString();
                }

            }
            // The hash is a 32-bit integer in decimal text and may carry a leading '-'.
            return columnNamesString.GetHashCode().ToString();
        }
    }
}
