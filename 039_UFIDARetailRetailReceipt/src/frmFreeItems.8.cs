using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 自由项录入框：货位参照的回填、附加按钮（库存量）和库存量表。
    /// </summary>
    public partial class frmFreeItems : UFormBase
    {
        /// <summary>
        /// 选了货位：库存量按新的货位查询
        /// </summary>
        private void refPos_FillControl(object sender, gerenalEventAgrs e)
        {
            this.stockQuantityPosID = refPos.RefID;
            if (objUCGridStockQuantity.Visible && ParentFormRetail.showStocuQuantity)
            {
                StockQuantityClick(true);
            }
        }

        /// <summary>
        /// 清空了货位
        /// </summary>
        private void refPos_ContentClear(object sender, gerenalEventAgrs e)
        {
            this.stockQuantityPosID = string.Empty;
            if (objUCGridStockQuantity.Visible && ParentFormRetail.showStocuQuantity)
            {
                StockQuantityClick(true);
            }
        }

        /// <summary>
        /// 在各录入项之后加上按钮：库存量（显示或隐藏当前商品的库存量表）
        /// </summary>
        private void AddButtons(int intTop, int intTabIndex)
        {
            btnStockQuantity.Name = "btnStockQuantity";
            btnStockQuantity.Text = "库存量";
            btnStockQuantity.Width = 90;
            btnStockQuantity.Height = 30;
            btnStockQuantity.Top = intTop * 43 + 10;
            btnStockQuantity.Left = 15;
            btnStockQuantity.TabIndex = intTabIndex;
            btnStockQuantity.Click -= new EventHandler(btnStockQuantity_Click);
            btnStockQuantity.Click += new EventHandler(btnStockQuantity_Click);
            pnContainer.Controls.Add(btnStockQuantity);
        }

        private void btnStockQuantity_Click(object sender, EventArgs e)
        {
            ParentFormRetail.showStocuQuantity = !ParentFormRetail.showStocuQuantity;
            if (ParentFormRetail.showStocuQuantity)
            {
                StockQuantityClick(false);
            }
            else if (objUCGridStockQuantity.Visible)
            {
                objUCGridStockQuantity.Visible = false;
                this.Height -= objUCGridStockQuantity.Height;
            }
        }

        /// <summary>
        /// 显示当前商品的库存量：有自由项的商品按自由项组合列出，否则按批次、生产日期、货位列出。
        /// isRefresh 为真时只刷新已显示的表。
        /// </summary>
        private void StockQuantityClick(bool isRefresh)
        {
            string itemID = Tools.GetStringColumnValue(_parentRow["fchrItemID"]);
            DataTable frees = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "exec sp_GetItemFree @fchrItemID=@id", new System.Data.SqlClient.SqlParameter("@id", itemID)).Tables[0];
            DataTable stocks = frees.Rows.Count > 0 ? GetMultiData(itemID) : GetStockQuantityData();
            objUCGridStockQuantity.DataSource = stocks;
            objUCGridStockQuantity.ReadOnly = true;
            if (isRefresh && objUCGridStockQuantity.Visible)
            {
                return;
            }
            if (!this.MainPanel.Controls.Contains(objUCGridStockQuantity))
            {
                objUCGridStockQuantity.Dock = DockStyle.Bottom;
                objUCGridStockQuantity.Height = 150;
                this.MainPanel.Controls.Add(objUCGridStockQuantity);
            }
            if (!objUCGridStockQuantity.Visible || !isRefresh)
            {
                objUCGridStockQuantity.Visible = true;
                this.Height += objUCGridStockQuantity.Height;
            }
        }
    }
}
