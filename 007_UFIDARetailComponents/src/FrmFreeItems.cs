/*
 * Shows a dialog where the user enters one quantity per combination of an item's free-item values,
 * optionally next to each combination's stock balance, and returns the entries as XML. Callers set
 * ItemID, ShowPosition, CheckShowCaculateBalance, ItemFreeMSG and the position (through
 * SetPositionProperty) before calling InitForm, because InitForm reads all of them once to build
 * the shared items table. InitForm gets the free-item names from sp_GetItemFree, can seed rows
 * from the ItemStocks balance query, appends earlier entries, and binds the table to the grid. The
 * OK button reads the same table back and stores the result in ItemFreeXML.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 商品自由项录入：按商品启用的自由项（sp_GetItemFree 的 fchrFreeName）逐行录入自由项值和数量，
    /// 可显示各自由项组合的结存数量（ItemStocks）。确定后 ItemFreeXML 为
    /// &lt;Root number="合计数量" fchrPosID="" fchrPosName=""&gt;&lt;Item Index="-1" 自由项="值" flotQuantity="数量"/&gt;...&lt;/Root&gt;
    /// </summary>
    public class FrmFreeItems : Form
    {
        /// <summary>
        /// Used as both the grid column the user types into and the attribute written on each Item
        /// in the result XML, so LoadPrevious can read back what btnOK_Click wrote.
        /// </summary>
        private const string QuantityColumn = "flotQuantity";
        /// <summary>
        /// This is the alias of the SUM in the balance query. The column is also added empty when
        /// the query is skipped, so the grid setup can always find it.
        /// </summary>
        private const string BalanceColumn = "flotBalance";

        private DataGridView grid;
        private Label lblPosition;
        private CheckBox chkAdd;
        private Button btnOK;
        private Button btnCancel;
        private DataTable items;
        /// <summary>
        /// Free-item names in stored-procedure order; each one is used as a table column name, an
        /// SQL column name and an XML attribute name.
        /// </summary>
        private string[] freeNames = new string[0];
        private string positionID = string.Empty;
        private string positionName = string.Empty;
        private string itemFreeXML = string.Empty;

        public FrmFreeItems()
        {
            this.grid = new DataGridView();
            this.lblPosition = new Label();
            this.chkAdd = new CheckBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.grid.Location = new Point(8, 8);
            this.grid.Size = new Size(464, 250);
            this.grid.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            // Keeps a blank row at the bottom so the user can enter combinations that have no
            // balance row.
            this.grid.AllowUserToAddRows = true;
            this.lblPosition.Location = new Point(8, 268);
            this.lblPosition.AutoSize = true;
            this.lblPosition.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            this.lblPosition.Visible = false;
            this.chkAdd.Location = new Point(8, 292);
            this.chkAdd.AutoSize = true;
            this.chkAdd.Text = "继续录入";
            this.chkAdd.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            this.btnOK.Location = new Point(316, 290);
            this.btnOK.Size = new Size(75, 26);
            this.btnOK.Text = "确定";
            this.btnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnOK.Click += new EventHandler(btnOK_Click);
            this.btnCancel.Location = new Point(397, 290);
            this.btnCancel.Size = new Size(75, 26);
            this.btnCancel.Text = "取消";
            this.btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.ClientSize = new Size(480, 324);
            this.Controls.AddRange(new Control[] { this.grid, this.lblPosition, this.chkAdd, this.btnOK, this.btnCancel });
            this.CancelButton = this.btnCancel;
            this.Name = "FrmFreeItems";
            this.ShowInTaskbar = false;
        }

        #region 属性

        public string ItemID { get; set; }

        /// <summary>
        /// 是否录入仓位（仓位由明细界面的仓位控件带入）
        /// </summary>
        public bool ShowPosition { get; set; }

        /// <summary>
        /// 是否显示结存数量
        /// </summary>
        public bool CheckShowCaculateBalance { get; set; }

        /// <summary>
        /// 上次录入的自由项XML（编辑时带入）
        /// </summary>
        public string ItemFreeMSG { get; set; }

        public bool FromXMLISNULL { get; set; }

        /// <summary>
        /// 单据模板
        /// </summary>
        public XmlDocument TempleNode { get; set; }

        /// <summary>
        /// 确定后是否继续录入下一行
        /// </summary>
        public bool IsAdd
        {
            get { return chkAdd.Checked; }
        }

        /// <summary>
        /// 录入结果
        /// </summary>
        public string ItemFreeXML
        {
            get { return itemFreeXML; }
        }

        #endregion

        /// <summary>
        /// 设置仓位（fchrPosName 的 ControlValue 为仓位ID，RefName 为仓位名称）
        /// </summary>
        public void SetPositionProperty(string controlName, string propertyName, string value)
        {
            if (propertyName == "ControlValue")
            {
                positionID = value ?? string.Empty;
            }
            else if (propertyName == "RefName")
            {
                positionName = value ?? string.Empty;
            }
            // Runs on every call, so the label follows ShowPosition as it stands at that moment;
            // controlName is not read.
            lblPosition.Visible = ShowPosition;
            lblPosition.Text = "仓位：" + positionName;
        }

        /// <summary>
        /// 按商品的自由项建立录入表格
        /// </summary>
        public void InitForm()
        {
            DataSet ds = new DataSet();
            // Only table t1 is read. new Guid throws FormatException when ItemID is not a GUID
            // string.
            SqlAccess.FillDataset(SysPara.ConnectionString, "sp_GetItemFree", ds, new string[] { "t1", "t2" },
                new SqlParameter("@fchrItemID", new Guid(this.ItemID)));
            DataTable frees = ds.Tables["t1"];
            freeNames = new string[frees.Rows.Count];
            for (int i = 0; i < frees.Rows.Count; i++)
            {
                freeNames[i] = Tools.GetStringColumnValue(frees.Rows[i]["fchrFreeName"]);
            }
            // Balance rows come first; without the balance option the table starts with no columns
            // and no rows.
            items = CheckShowCaculateBalance ? Balances() : new DataTable();
            foreach (string name in freeNames)
            {
                if (!items.Columns.Contains(name))
                {
                    items.Columns.Add(name, typeof(string));
                }
            }
            if (!items.Columns.Contains(BalanceColumn))
            {
                items.Columns.Add(BalanceColumn, typeof(decimal));
            }
            // Clears any read-only flag on the data column; user edits are blocked at grid level
            // further down instead.
            items.Columns[BalanceColumn].ReadOnly = false;
            items.Columns.Add(QuantityColumn, typeof(decimal));
            // Must run after every column exists, because LoadPrevious writes both the free-item
            // columns and the quantity column.
            LoadPrevious();
            grid.DataSource = items;
            grid.Columns[BalanceColumn].ReadOnly = true;
            grid.Columns[BalanceColumn].HeaderText = "结存数量";
            grid.Columns[BalanceColumn].Visible = CheckShowCaculateBalance;
            grid.Columns[QuantityColumn].HeaderText = "数量";
        }

        /// <summary>
        /// 各自由项组合的结存数量
        /// </summary>
        private DataTable Balances()
        {
            // With no free items there is nothing to group by, so an empty table is returned and
            // InitForm adds the columns itself.
            if (freeNames.Length == 0)
            {
                return new DataTable();
            }
            string columns = string.Join(",", freeNames);
            // With names Color and Size this builds SELECT Color,Size, SUM(flotQuantity) AS
            // flotBalance FROM ItemStocks WHERE fchrItemID = @fchrItemID GROUP BY Color,Size,
            // giving one row per stored combination.
            string sql = string.Format("SELECT {0}, SUM(flotQuantity) AS {1} FROM ItemStocks WHERE fchrItemID = @fchrItemID", columns, BalanceColumn);
            // Filters by position only when positions are shown and SetPositionProperty set an ID
            // before InitForm; @fchrPosID is passed either way.
            if (ShowPosition && positionID.Length > 0)
            {
                sql += " AND fchrPosID = @fchrPosID";
            }
            sql += " GROUP BY " + columns;
            return SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql,
                new SqlParameter("@fchrItemID", this.ItemID), new SqlParameter("@fchrPosID", positionID)).Tables[0];
        }

        /// <summary>
        /// 编辑时带入上次录入的数量
        /// </summary>
        private void LoadPrevious()
        {
            // Null or empty means a fresh entry, so the table keeps only the balance rows, if
            // there are any.
            if (string.IsNullOrEmpty(ItemFreeMSG))
            {
                return;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(ItemFreeMSG);
            foreach (XmlElement item in doc.DocumentElement.SelectNodes("Item"))
            {
                // Earlier entries are appended as separate rows and not merged with balance rows,
                // so they show no balance. A missing attribute gives an empty string.
                DataRow row = items.NewRow();
                foreach (string name in freeNames)
                {
                    row[name] = item.GetAttribute(name);
                }
                row[QuantityColumn] = Tools.GetDblColumnValue(item.GetAttribute(QuantityColumn));
                items.Rows.Add(row);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Commits the cell being edited so its value reaches the table before the loop reads
            // it.
            grid.EndEdit();
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("Root");
            doc.AppendChild(root);
            decimal total = 0;
            foreach (DataRow row in items.Rows)
            {
                // Skips rows deleted in the grid and rows without a non-zero quantity, which drops
                // balance rows the user left blank. For quantities 2, empty, 0 and 3, two Item
                // elements are written and number becomes 5.
                if (row.RowState == DataRowState.Deleted || row.IsNull(QuantityColumn) || (decimal)row[QuantityColumn] == 0)
                {
                    continue;
                }
                XmlElement item = doc.CreateElement("Item");
                item.SetAttribute("Index", "-1");
                foreach (string name in freeNames)
                {
                    item.SetAttribute(name, Tools.GetStringColumnValue(row[name]));
                }
                item.SetAttribute(QuantityColumn, row[QuantityColumn].ToString());
                root.AppendChild(item);
                total += (decimal)row[QuantityColumn];
            }
            root.SetAttribute("number", total.ToString());
            // Position attributes are written empty when positions are hidden, even if a position
            // was set.
            root.SetAttribute("fchrPosID", ShowPosition ? positionID : string.Empty);
            root.SetAttribute("fchrPosName", ShowPosition ? positionName : string.Empty);
            // When no rows were kept, the result is an empty string rather than a Root with no
            // Items.
            itemFreeXML = root.ChildNodes.Count == 0 ? string.Empty : doc.OuterXml;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
