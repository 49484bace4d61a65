/*
 * Holds the named root over all report data sources as a list. A string indexer returns the first
 * data source whose Name equals the key exactly, or null when none matches.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing.Design;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Utility;
using System.Security.Cryptography.X509Certificates;
using System.ComponentModel.Design.Serialization;
using System.ComponentModel.Design;

namespace  UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 报表数据源
    /// </summary>
    public class ReportMainDataSource
    {
        string name;
        /// <summary>
        /// Starts as an empty list, so the indexer works before anything is added. A null assigned
        /// through the setter makes the indexer throw.
        /// </summary>
        List<IReportDataSource> _DataSources = new List<IReportDataSource>();

        /// <summary>
        /// 所有数据源的集合
        /// </summary>
        [UDescription("RES_STR_INFO_0008", "配置数据源的操作信息", typeof(UFIDA_Retail_PosPrint_DataSource)),
        Editor(typeof(ReportDataSourceEditor), typeof(UITypeEditor)),
        UDisplayName("RES_STR_INFO_0009", "所有数据源的集合", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UCategory("RES_STR_INFO_0010", "集合", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public List<IReportDataSource> DataSources
        {
            get { return _DataSources; }
            set { _DataSources = value; }
        }



        /// <summary>
        /// 所有数据源的根节点名称
        /// </summary>
        [UCategory("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDescription("RES_STR_INFO_0011", "所有数据源的根节点名称", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0012", "名称", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [ReadOnly(true)]
        public string Name
        {
            // ReadOnly(true) only stops editing in the property grid; code can still assign Name.
            get { return name; }
            set { name = value; }
        }

        /// <summary>
        /// 根据名称获取指定的数据源
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public IReportDataSource this[string name]
        {
            get
            {
                foreach (IReportDataSource item in DataSources)
                {
                    // Unlike ReportDataSource.GetTable, this comparison neither trims nor ignores
                    // case, so "Orders" does not find "orders".
                    if (item.Name == name)
                    {
                        return item;
                    }
                }
                return null;
            }
        }


    }
}
