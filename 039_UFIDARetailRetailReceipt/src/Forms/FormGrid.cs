/*
 * A borderless form hosting a read-only grid whose columns and colours are built from an XML
 * model. InitGridView turns each child of Root/开单实体区/SingleItem into a text column bound to its
 * MappingName. GetColumnIsVisible decides whether that column is shown, and GetDefaultCellStyle
 * decides its alignment and number format, which for user-defined fields comes from a database
 * query in GetItemCDefFormat. Width left over in the grid is shared among visible columns, with
 * the last visible column taking the remainder and set to fill. Colours come from Root/网格颜色控制 when
 * present, else from defaults, and are applied through the colour properties.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt.Forms
{
    /// <summary>
    /// 在parent窗体上定位显示网格
    /// </summary>
    public partial class FormGrid : Form
    {
        public UControlDataGrid myGridView;
        /// <summary>
        /// Grid模型
        /// </summary>
        public XmlDocument xmlDoc;
        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="xmlDoc">Grid模型</param>
        public FormGrid(XmlDocument xmlDoc)
        {
            InitializeComponent();
            this.xmlDoc = xmlDoc;
            // InitGridView later sets this header colour again through CaptionBackColor, using the
            // same value as its default.
            this.myGridView.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(16, 40, 110);//新增需求自定义背景色
            SysPara.AddSysPara("ItemPicker", false);
        }

        private string dealSuspendCode = ""; //挂单（q?）时保存的手写签名

        /// <summary>
        /// 挂单（q?）时保存的手写签名
        /// </summary>
        public string DealSuspendCode
        {
            get { return dealSuspendCode; }
            set { dealSuspendCode = value; }
        }

        /// <summary>
        /// Initialised when the form is constructed, from Tools.CreateBillDate.
        /// </summary>
        private DateTime dealSuspendDate = Tools.CreateBillDate();//挂单（q?）时保存的时间

        /// <summary>
        /// 挂单（q?）时保存的时间
        /// </summary>
        public DateTime DealSuspendDate
        {
            get { return dealSuspendDate; }
            set { dealSuspendDate = value; }
        }


        /// <summary>
        /// 是否开启打印功能（原:是否开启打印功能）
        /// </summary>
        private bool systemPrintOnOff;
        /// <summary>
        /// 是否开启打印功能（原:是否开启打印功能）
        /// </summary>
        public bool SystemPrintOnOff
        {
            get { return systemPrintOnOff; }
            set { systemPrintOnOff = value; }
        }
        /// <summary>
        /// xmlDoc
        /// </summary>
        public XmlDocument XMLDocmModel
        {
            get { return xmlDoc; }
            set { xmlDoc = value; }
        }
        private bool isSaleByVipPoint;
        /// <summary>
        /// 积分兑换添加可否积分赠送标记
        /// </summary>
        public bool IsSaleByVipPoint
        {
            get { return isSaleByVipPoint; }
            set { isSaleByVipPoint = value; }
        }
        /// <summary>
        /// 初始化列表视图
        /// </summary>
        public void InitGridView()
        {
            int visibleWidth = 0, visibleCount = 0;
            // The model must contain this node, otherwise the loop below throws on a null
            // reference.
            XmlNode gridNode = this.xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");

            // Clearing first makes a repeated call rebuild the columns instead of appending
            // duplicates.
            myGridView.Columns.Clear();
            for (int i = 0; i < gridNode.ChildNodes.Count; i++)
            {
                XmlNode columnNode = gridNode.ChildNodes[i];
                DataGridViewColumn column = new DataGridViewTextBoxColumn();

                column.HeaderText = Tools.GetStringAttribute(columnNode as XmlElement, "Caption");
                column.DataPropertyName = Tools.GetStringAttribute(columnNode as XmlElement, "MappingName");
                // The column name equals the mapping name, so cells can be looked up by data
                // field.
                column.Name = column.DataPropertyName;
                column.Visible = GetColumnIsVisible(columnNode);
                // Only visible columns get the XML width and style and count toward the totals
                // used for sharing extra width.
                if (column.Visible)
                {
                    column.Width = Tools.GetIntAttribute(columnNode as XmlElement, "Width");
                    visibleCount++;
                    visibleWidth += column.Width;

                    column.DefaultCellStyle = GetDefaultCellStyle(columnNode);
                }
                column.SortMode = DataGridViewColumnSortMode.NotSortable;
                myGridView.Columns.Add(column);

                column.Visible = GetColumnIsVisible(columnNode);
            }

            // Example: grid width 292, row headers 40, visible widths 100 and 80 give 292 - 40 -
            // 180 - 5 = 67 spare pixels.
            visibleWidth = myGridView.Width - myGridView.RowHeadersWidth - visibleWidth - 5;
            // When the configured widths already use up the grid, no column is widened and none is
            // set to fill.
            if (visibleWidth > 0 && visibleCount > 0)
            {
                // Continuing the example, each of the 2 columns gains 67 / 2 = 33, which leaves 1
                // pixel; the last visible column takes it and is set to fill.
                int widthDelta = visibleWidth / visibleCount;
                DataGridViewColumn autoSizeColumn = null;
                foreach (DataGridViewColumn column in myGridView.Columns)
                {
                    if (column.Visible)
                    {
                        column.Width += widthDelta;
                        visibleWidth -= widthDelta;
                        autoSizeColumn = column;
                    }
                }
                autoSizeColumn.Width += visibleWidth;
                autoSizeColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            }

            #region 设置颜色

            Color cSelBackColor = Color.PaleTurquoise;
            Color cAltBackColor = Color.Gainsboro;
            Color cDefBackColor = Color.White;

            Color cSelForeColor = Color.Black;
            Color cAltForeColor = Color.Black;
            Color cDefForeColor = Color.Black;

            Color cCaptionBackColor = Color.FromArgb(16, 40, 110);
            Color cCaptionForeColor = Color.White;
            // Parsing errors are swallowed; colours read before the failing attribute keep their
            // parsed values and the rest keep the defaults above.
            try
            {
                XmlElement xmlColor = this.xmlDoc.SelectSingleNode("Root/网格颜色控制") as XmlElement;
                if (xmlColor != null)
                {
                    cSelBackColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "SelectionBackColor"));
                    cAltBackColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "AlternatingRowBackColor"));
                    cDefBackColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "DefaultRowBackColor"));

                    cSelForeColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "SelectionForeColor"));
                    cAltForeColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "AlternatingRowForeColor"));
                    cDefForeColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "DefaultRowForeColor"));

                    cCaptionBackColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "CaptionBackColor"));
                    cCaptionForeColor = GetColorFromString(Tools.GetStringAttribute(xmlColor, "CaptionForeColor"));
                }
            }
            catch { }
            this.SelectionBackColor = cSelBackColor;
            this.AlternatingRowBackColor = cAltBackColor;
            this.DefaultRowBackColor = cDefBackColor;

            this.SelectionForeColor = cSelForeColor;
            this.AlternatingRowForeColor = cAltForeColor;
            this.DefaultRowForeColor = cDefForeColor;

            this.CaptionBackColor = cCaptionBackColor;
            this.CaptionForeColor = cCaptionForeColor;
            #endregion
        }

        private Color GetColorFromString(string colorValue)
        {
            // An empty value gives Transparent rather than the default colour, so each attribute
            // should be filled in when the colour element exists.
            if (colorValue.Length == 0) return Color.Transparent;
            // A value without commas is taken as a colour name, such as "Red".
            if (colorValue.IndexOf(',') == -1) return Color.FromName(colorValue);

            string[] cValue = colorValue.Split(',');
            // Example: "16,40,110" gives that RGB colour; any other number of parts gives
            // Transparent, and non-numeric parts throw, which InitGridView catches.
            if (cValue.Length == 3)
            {
                return Color.FromArgb(int.Parse(cValue[0]), int.Parse(cValue[1]), int.Parse(cValue[2]));
            }
            return Color.Transparent;
        }

        private bool GetColumnIsVisible(XmlNode node)
        {
            XmlElement xmlNode = node as XmlElement;
            // A column is shown only if it has a caption, a non-zero width, IsDisplay set and,
            // when Conditions is given, a condition that SysPara.ExecuteParamLogic accepts.
            if (Tools.GetStringAttribute(xmlNode, "Caption") == string.Empty) return false;
            if (Tools.GetStringAttribute(xmlNode, "Width") == string.Empty
                || Tools.GetIntAttribute(xmlNode, "Width") == 0) return false;
            if (!Tools.GetBoolAttribute(xmlNode, "IsDisplay")) return false;

            string cond = Tools.GetStringAttribute(xmlNode, "Conditions");
            if (cond.Length > 0 && !SysPara.ExecuteParamLogic(cond)) return false;

            return true;
        }

        private DataGridViewCellStyle GetDefaultCellStyle(XmlNode node)
        {
            XmlElement xmlNode = node as XmlElement;
            DataGridViewCellStyle cellStyle = new DataGridViewCellStyle();

            string align = Tools.GetStringAttribute(xmlNode, "Align");
            string format = Tools.GetStringAttribute(xmlNode, "Format");

            // Upper-casing lets "right" match, and the codes "1" and "2" mean right and centre;
            // anything else aligns left.
            switch (align.ToUpper())
            {
                case "RIGHT":
                case "1":
                    cellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
                    break;
                case "CENTER":
                case "2":
                    cellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                    break;
                default:
                    cellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                    break;
            }
            switch (format.ToUpper())
            {
                // Letters select system-wide formats for quantity, price, money, date and
                // date-time.
                case "Q":
                    cellStyle.Format = SysPara.FormatQuantity();
                    break;
                case "P":
                    cellStyle.Format = SysPara.FormatPrice();
                    break;
                case "M":
                    cellStyle.Format = SysPara.FormatMoney();
                    break;
                case "D":
                    cellStyle.Format = SysPara.FormatDate();
                    break;
                case "T":
                    cellStyle.Format = SysPara.FormatDateTime();
                    break;
                case "0":
                case "1":
                case "2":
                case "3":
                case "4":
                case "5":
                case "6":
                    // A digit gives that many decimal places; for example "2" becomes "0.00".
                    cellStyle.Format = string.Format("0.{0}", new string('0', int.Parse(format)));
                    break;
                case "U"://自定义项
                    // User-defined fields take their decimal digits from the database by mapping
                    // name.
                    string mappingName = Tools.GetStringAttribute(xmlNode, "MappingName");
                    cellStyle.Format = this.GetItemCDefFormat(mappingName);
                    break;
                case "":
                    break;
                default:
                    // Any other value is used unchanged as a .NET format string; only the switch
                    // compares it upper-cased.
                    cellStyle.Format = format;
                    break;
            }
            cellStyle.WrapMode = DataGridViewTriState.False;
            // An empty NullValue shows null cells as blank.
            cellStyle.NullValue = string.Empty;
            return cellStyle;
        }
        //获取自定义项保留小数点后位数
        public string GetItemCDefFormat(string mappingName)
        {
            // Quotes in the mapping name are doubled so the name stays inside the SQL string
            // literal.
            string sql = string.Format("SELECT ftinDecimalDigits FROM RMUserDefBase WITH(NOLOCK) WHERE fchrDicDbName='{0}' ", (mappingName ?? "").Replace("'", "''"));
            object value = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);
            if (value == null)
            {
                // No matching row gives an empty format, so values are shown without a fixed
                // number of decimals.
                return "";
            }
            int pointNum = Tools.GetIntColumnValue(value);
            string formatString = "";
            // Example: 3 digits build "000" and then "0.000"; 0 or a negative count returns an
            // empty string.
            for (int i = 0; i < pointNum; i++)
            {
                formatString += "0";
            }
            if (!formatString.Equals(""))
            {
                formatString = "0." + formatString;
            }
            return formatString;
        }
    }
}
