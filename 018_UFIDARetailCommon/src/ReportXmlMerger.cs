/*
 * Combines a standard and a custom report XML document into Result, section by section, calling
 * the section mergers in a fixed order that also sets the order of the appended child elements.
 * ColumnHeaderLines is merged by XmlLibrary. DataFilters either takes whichever side exists or
 * appends the custom children after the standard ones. QueryConfig cells are matched by their Name
 * attribute, and a pair with the same name is merged by XmlLibrary. The grid is handled by
 * MergeGrid.
 */
using System.Xml;
using System.Collections.Generic;
using System.Windows.Forms;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// 短期追加报表配置种三个节点，分别为QueryConfig节点。ReportGrid节点，DataFilters节点，ColumnHeaderLines节点
    /// 有2种合并情况：1、noName节点。用来进行简单追加
    ////         颜色、锁定列、冻结列、列标题、各列文字样式、（追加DataFilters和ColumnHeaderLines节点）
    ////2、FullName节点：属性Cell中的Name属性相同。属性和文本内容都可以替换，
    ////         主要处理的属性有（是否必须合计、默认合计、列宽、排序、行数、前景色、字体加粗、列样式）
    ///             一些不能替换的属性要新生成节点。如（输出、自动汇总、自动汇总来源）
    /// </summary>
    public class ReportXmlMerger : XmlMergerBase
    {
        public ReportXmlMerger(XmlDocument xdStandard, XmlDocument xdCustom)
            : base(xdStandard, xdCustom)
        {
        }
        public override void Merge()
        {
            // Runs first; every later step appends to Result.DocumentElement.
            MergeRootNode();

            SimpleMergeDocumentNodes("ConfigDocument");
            SimpleMergeDocumentNodes("QueryingDocument");
            MergeColumnHeaderLinesNode();
            MergeDataFiltersNode();
            MergeQueryConfig();
            MergeReportGrid();
        }
        private void MergeColumnHeaderLinesNode()
        {
            //节点复杂情况不考虑
            XmlNode std = StandardXml.SelectSingleNode("/Data/ColumnHeaderLines");
            XmlNode cus = CustomXml.SelectSingleNode("/Data/ColumnHeaderLines");
            // The merged node is appended only when XmlLibrary returns one, so a null result
            // leaves the section out of Result.
            XmlNode merged = XmlLibrary.MergeXmlNode(Result, std, cus);
            if (merged != null)
            {
                Result.DocumentElement.AppendChild(merged);
            }
        }
        private void MergeDataFiltersNode()
        {
            //节点复杂情况不考虑
            XmlNode std = StandardXml.SelectSingleNode("/Data/DataFilters");
            XmlNode cus = CustomXml.SelectSingleNode("/Data/DataFilters");

            // With only one side present, that node is deep-imported unchanged; with neither,
            // nothing is added.
            if (std == null || cus == null)
            {
                XmlNode std_cus = std == null ? cus : std;
                if (std_cus != null)
                {
                    Result.DocumentElement.AppendChild(Result.ImportNode(std_cus, true));
                }
            }
            else
            {
                // Both sides present: a deep copy of the standard node gets every custom child
                // appended after its own, with no matching, so duplicates remain.
                XmlNode merged = Result.ImportNode(std, true);
                foreach (XmlNode node in cus.ChildNodes)
                {
                    merged.AppendChild(Result.ImportNode(node, true));
                }
                Result.DocumentElement.AppendChild(merged);
            }
        }
        private void MergeQueryConfig()
        {
            Dictionary<string, XmlNode> stdlist = new Dictionary<string, XmlNode>();
            Dictionary<string, XmlNode> cuslist = new Dictionary<string, XmlNode>();
            string name;//替换时用到的名字

            // The first standard Cell with a given Name wins; later standard cells with the same
            // Name are dropped.
            foreach (XmlNode std in StandardXml.SelectNodes("/Data/QueryConfig/Cell"))
            {
                name = XmlLibrary.GetStringAttribute((XmlElement)std, "Name");
                if (!stdlist.ContainsKey(name))
                {
                    stdlist.Add(name, std);
                }
            }

            string cusname;//合并基础上额外增加名字为cusname的节点
            foreach (XmlNode cus in CustomXml.SelectNodes("/Data/QueryConfig/Cell"))
            {
                cusname = XmlLibrary.GetStringAttribute((XmlElement)cus, "Name");
                // A custom cell with a new Name is added as is. A repeated Name goes to cuslist;
                // only its first repeat is kept, and it is merged over whatever cell already holds
                // that Name, standard or custom.
                if (!stdlist.ContainsKey(cusname))
                {
                    stdlist.Add(cusname, cus);
                }
                else
                {
                    if (!cuslist.ContainsKey(cusname))
                    {
                        cuslist.Add(cusname, cus);
                    }
                }
            }
            foreach (string key in cuslist.Keys)
            {
                // Example: standard cells A and B with custom cells B and C give A, then the merge
                // of both B cells, then C.
                stdlist[key] = XmlLibrary.MergeXmlNode(Result, stdlist[key], cuslist[key]);//优先使用cus中同节点的属性
            }

            XmlNode ResultQueryConfig = Result.CreateNode(XmlNodeType.Element, "QueryConfig", null);
            foreach (XmlNode node in stdlist.Values)
            {
                ResultQueryConfig.AppendChild(Result.ImportNode(node, true));
            }

            Result.DocumentElement.AppendChild(ResultQueryConfig);
        }
        private void MergeReportGrid()
        {
            MergeGrid("ReportGrid");
        }
    }
}
