/*
 * Handles the screen work of the retail sales-entry form. It applies a quantity typed into the
 * numeric box to the current line, pages the shortcut button list and the item detail panel, moves
 * or scrolls the line grid from on-screen arrow buttons, shows the current item's picture, and
 * maps keystrokes to function-key entries in the form's XML layout document. Shared state includes
 * the paging counters (iCurPageIndex, iCurIndex, ItemInfoPageNum, isLastInfoPage, LineCount,
 * isInit), the ItemImageDic picture cache, and xmlDoc, which both ShowItemInfo and ProcessCmdKey
 * query. Most handlers end by putting focus back on refItem so the next barcode goes to the item
 * reference box. ShowItemInfo and ShowItemImage find the current item the same way: the grid's
 * current row, stepped back one when it is the trailing blank row, falling back to the initial
 * logo when no row remains.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Drawing;
using System.Data;
using System.IO;
using System.Drawing.Imaging;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.Components;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;
using UFIDA.Retail.NPos;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.VipDoWith;
using UFIDA.SecondDevelop.Controls;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail : System.Windows.Forms.Form, ICheckableForm,IDataWindow
    {
        #region 销售零售开单界面刷新方法
        /// <summary>
        /// Applies a quantity typed into the numeric control to the current line through
        /// ModifyQuantity.ModifyQuantityDirectly, and redraws the totals only when that call
        /// reports success. A presell state of 3 or 4 blocks the edit entirely.
        /// </summary>
        private void uc3_TextChanged(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
            if (this.objItemData.PresellState == 3 || this.objItemData.PresellState == 4)
            {
                return;
            }

            UNumbericText current = sender as UNumbericText;
            if (current.TextBox.TextBox.TextLength == 0)
            {
                return;
            }

            try
            {
                //修改数量

                #region UIL调用(修改数量)
                double nChangeQuantity = Convert.ToDouble(current.TextBox.Text);
                // Zero is ignored, so this box can never set a line's quantity to 0.
                if (nChangeQuantity == 0)
                {
                    return;
                }
                ModifyQuantity modify = new ModifyQuantity();
                // ItemData[RowIndex] is the model of the line currently selected in the grid.
                ModelItem model = ItemData[RowIndex];

                // Only a real item line takes a typed quantity here: it must have an empty
                // fchrECOrderDetailID column, must not be in a promotion group, must have no
                // ChangeNo and must have zero BarcodeMoney. Every other line silently keeps its
                // quantity.
                if (model != null
                    && (!String.IsNullOrEmpty(model.ItemID))
                    && Tools.GetStringColumnValue(model.ItemRow["fchrECOrderDetailID"]).Length == 0
                    && model.IsPromotionGroup == false
                    && String.IsNullOrEmpty(model.ChangeNo) == true
                    && model.BarcodeMoney == 0)
                {
                    // Absolute values are compared, so typing 2 on a return line of -2 counts as
                    // no change and nothing is recalculated.
                    if (Math.Abs(nChangeQuantity) == Math.Abs(model.Quantity))
                    {
                        return;
                    }
                    //改变赠品数量不影响其他商品
                    if (model.IsLargess)
                    {
                        return;
                    }
                    if (model.IsReferData)
                    {
                        return;
                    }

                    //单品买赠了，不让修改数量
                    bool bChangeStatus = Tools.GetBoolColumnValue(ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
                    // When the discount-state attribute of the promotion node is set, the typed
                    // quantity is not applied; AutoCancelSalePromotion is called and the handler
                    // returns. The !IsLargess test always holds here, because gift lines have
                    // already returned above.
                    if (bChangeStatus && !model.IsLargess)
                    {
                        objEvents.AutoCancelSalePromotion();
                        return;
                    }

                    // The sign of the typed value is replaced by the sign of the existing
                    // quantity: typing -3 on a line of 5 gives 3, and typing 3 on a line of -5
                    // gives -3. A line whose quantity is 0 keeps the sign that was typed.
                    if (model.Quantity > 0)
                    {
                        nChangeQuantity = Math.Abs(nChangeQuantity);
                    }
                    if (model.Quantity < 0)
                    {
                        nChangeQuantity = 0 - Math.Abs(nChangeQuantity);
                    }
                    // The model and objMdlDisInfo are passed by ref, so ModifyQuantityDirectly may
                    // replace them. The old and new quantities are passed as separate arguments.
                    if (modify.ModifyQuantityDirectly(ref model, ref objMdlDisInfo, model.Quantity, nChangeQuantity))
                    {
                        SetStateDiplayTotal();
                    }
                }
                #endregion
            }
            catch { }
        }

        /// <summary>
        /// 在GridView上移动到上一页
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// 
        private void btnUp_Click(object sender, EventArgs e)
        {
            // Moves the shortcut list back one page; on page 0 nothing happens.
            if (iCurPageIndex <= 0)
            {
                return;
            }

            iCurPageIndex--;

            // Counts how many buttons fit in btn_down's width. Example: width 500, margin 5,
            // button width 95 gives (500-5)/(95+5) = 4.
            iMaxCountALine = (btn_down.Width - iMargin) / (iShortCutWidth + iMargin); //每一行最多放几个按钮
            // Page 0 holds one item fewer than a full row, and later pages hold two fewer. The
            // value is computed after the decrement, so it describes the page being moved to.
            if (iCurPageIndex == 0)
            {
                iMaxItemOnePage = iMaxCountALine - 1;
            }
            else
            {
                iMaxItemOnePage = iMaxCountALine - 2;
            }

            // iCurIndex is rewound past the page being left (iCurPageItemCount) and the page being
            // entered (iMaxItemOnePage), so InitShortCutList redraws from the start of the earlier
            // page. Example: iCurIndex 7, page size 2, current count 2 gives 3.
            iCurIndex = iCurIndex - iMaxItemOnePage - iCurPageItemCount;

            InitShortCutList();
            // Focus returns to refItem with its text selected, so the next entry replaces the text
            // instead of appending to it.
            refItem.Select();
            refItem.TextBox.Focus();
            refItem.TextBox.TextBox.SelectAll();

        }

        /// <summary>
        /// 在GridView上移动到下一页
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// 
        private void btnDown_Click(object sender, EventArgs e)
        {
            // Forward paging only raises the page index; InitShortCutList continues from iCurIndex
            // as it stands, while btnUp_Click rewinds it. ProcessCmdKey also calls this with null
            // arguments for PageDown.
            if (iCurPageIndex >= iMaxPages - 1)
            {
                return;
            }

            iCurPageIndex++;
            InitShortCutList();

            refItem.Select();
            refItem.TextBox.Focus();
            refItem.TextBox.TextBox.SelectAll();

        }

        /// <summary>
        ///  右侧快捷键点击响应事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void myShortCut_Click(object sender, EventArgs e)
        {
            // Runs the business function bound to the clicked button's XML node through
            // myShortCut_ShortCutClick, the same routine ProcessCmdKey uses for keyboard
            // shortcuts. The direct cast assumes the sender is always a UControlShortCutNew.
            UControlShortCutNew shortcut = (UControlShortCutNew)sender;
            
            XmlNode node = shortcut.Node;
            // After the function returns, a current line whose GUID text is empty counts as the
            // blank entry row, and selection moves to the last non-empty row.
            myShortCut_ShortCutClick(node);
            //快捷键调用的业务功能结束后焦点回到开单时，若当前行为空行，定位到行表最后一个非空行
            if (ItemData[RowIndex].GUID.ToString().Equals(""))
            {
                myGridView.SelectLastNotEmptyRow();
            }
        }

        /// <summary>
        /// 定义左键快捷键鼠标点击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Left_myShortCut_MouseDown(object sender, EventArgs e)
        {
            // A pressed shortcut's text turns light blue; Left_myShortCut_MouseUp restores black.
            UControlShortCutNew uc = (UControlShortCutNew)sender;
            uc.ForeColor = Color.FromArgb(95, 189, 234);
        }

        /// <summary>
        /// 定义左键快捷键鼠标抬起事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Left_myShortCut_MouseUp(object sender, EventArgs e)
        {
            UControlShortCutNew uc = (UControlShortCutNew)sender;
            uc.ForeColor = Color.Black;

        }

        /// <summary>
        /// 判断DataRow是否为空行
        /// </summary>
        /// <param name="oRow"></param>
        /// <returns></returns>
        public bool IsEmptyRow(DataRow oRow)
        {
            // A null row counts as not empty, but a deleted row counts as empty at once, because
            // reading the values of a Deleted row throws. Any other row is empty only when every
            // column's value Equals that column's DefaultValue; one differing column makes it
            // non-empty.
            if (oRow == null)
            {
                return false;
            }

            if (oRow.RowState == DataRowState.Deleted)
            {
                return true;
            }
            foreach (DataColumn col in oRow.Table.Columns)
            {

                if (!oRow[col].Equals(col.DefaultValue))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 设置挂起按钮名称
        /// </summary>
        private void setHangBtnText()
        {
            // More than one grid row is taken to mean the receipt holds lines besides the trailing
            // blank row.
            bool canhang = false;
            // 判断当前开单是否可以挂起
            if (myGridView.Rows.Count > 1)
            {
                canhang = true;
            }
            else
            {
                canhang = false;
            }
            // The ResumeReceipt button is searched for through all of leftDown's nested controls.
            // If it is not found, the label is not changed. Otherwise the label switches between
            // the suspend-form OK text and the RES_STR_INFO_0321 resource.
            Control[] sa = leftDown.Controls.Find("ResumeReceipt", true);
            if (sa.Length <= 0)
            {
                return;
            }
            if (canhang)
            {

                sa[0].Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSuspend_btnOK_Text;
            }
            else
            {
                sa[0].Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0321;
            }
        }

        /// <summary>
        /// 表格方向按钮是否显示
        /// </summary>
        private void setGridViewDirectionBtnShow()
        {
            // The up and down arrows appear only when the row count exceeds GridViewLineCount.
            int nrows = myGridView.Rows.Count;
            if (nrows > GridViewLineCount)
            {
                btnGridUp.Visible = true;
                btnGridDown.Visible = true;
            }
            else
            {
                btnGridDown.Visible = false;
                btnGridUp.Visible = false;
            }
            //统计表格已显示列的总宽度
            int nTotalWidth = 0;
            // Adds up the widths of visible columns only. Example: columns of 300, 250 and 200
            // make 750; against a grid 700 wide, the left and right arrows are shown.
            for (int i = 0; i < this.myGridView.Columns.Count; ++i)
            {
                if (myGridView.Columns[i].Visible == true)
                {
                    nTotalWidth += myGridView.Columns[i].Width;
                }

            }
            if (nTotalWidth > myGridView.Width)
            {
                btnGridLeft.Visible = true;
                btnGridRight.Visible = true;
            }
            else
            {

                btnGridLeft.Visible = false;
                btnGridRight.Visible = false;
            }


            // The three named quantity controls are placed at child indices 0, 1 and 2 of
            // GridDirectionPanel, in that order, each time this runs.
            GridDirectionPanel.Visible = true;
            foreach (Control c in GridDirectionPanel.Controls)
            {
                if (c.Name == "AddQuantityOne")
                {
                    GridDirectionPanel.Controls.SetChildIndex(c, 0);
                }
                if (c.Name == "ucQuantityInput")
                {
                    GridDirectionPanel.Controls.SetChildIndex(c, 1);
                }
                if (c.Name == "SubtractQuantityOne")
                {
                    GridDirectionPanel.Controls.SetChildIndex(c, 2);
                }

            }

        }

        /// <summary>
        /// 切换grid网格
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnGrid_Click(object sender, EventArgs e)
        {
            // Dispatches on the sender's Name. Up and Down set CurrentCell to the first visible
            // column of the neighbouring row, because DataGridView refuses a hidden cell as the
            // current cell.
            UControlShortCutNew uc = (UControlShortCutNew)sender;
            if (uc.Name.Equals("btnGridUp"))
            {
                if (myGridView.CurrentRowIndex > 0)
                {
                    for (int j = 0; j < myGridView.Columns.Count; j++)
                    {
                        if (myGridView.Columns[j].Visible == true)
                        {
                            myGridView.CurrentCell = myGridView[j, myGridView.CurrentRowIndex - 1];
                            break;
                        }
                    }
                }

            }
            else if (uc.Name.Equals("btnGridDown"))
            {
                // The last row has no row below it, so Down does nothing there, just as Up does
                // nothing on row 0.
                if (myGridView.CurrentRowIndex < myGridView.Rows.Count - 1)
                {
                    for (int j = 0; j < myGridView.Columns.Count; j++)
                    {
                        if (myGridView.Columns[j].Visible == true)
                        {
                            myGridView.CurrentCell = myGridView[j, myGridView.CurrentRowIndex + 1];
                            break;
                        }
                    }
                }

            }

            else if (uc.Name.Equals("btnGridLeft"))
            {
                // Left scrolls back by the hidden part of the first displayed column, so that
                // column lines up with the left edge.
                if (myGridView.HorizontalScrollingOffset > 0)
                {

                    //FirstDisplayedScrollingColumnHiddenWidth可能为0，此时先左移2个像素
                    if (myGridView.FirstDisplayedScrollingColumnHiddenWidth != 0)
                    {
                        myGridView.HorizontalScrollingOffset -= myGridView.FirstDisplayedScrollingColumnHiddenWidth;
                    }
                    else
                    {
                        myGridView.HorizontalScrollingOffset -= 2;
                        myGridView.HorizontalScrollingOffset -= myGridView.FirstDisplayedScrollingColumnHiddenWidth;
                    }
                }
            }
            else if (uc.Name.Equals("btnGridRight"))
            {
                // Right scrolls by the visible part of the first displayed column, bringing the
                // next column to the left edge. Example: width 100 with 30 hidden adds 70. The
                // limit compares the offset with the grid's own width in pixels.
                if (myGridView.HorizontalScrollingOffset < myGridView.Width)
                {
                    //滚动当前列未显示部分的长度
                    myGridView.HorizontalScrollingOffset += myGridView.Columns[myGridView.FirstDisplayedScrollingColumnIndex].Width - myGridView.FirstDisplayedScrollingColumnHiddenWidth;
                }
            }

            // Every arrow button returns focus to the item reference box, even when the grid did
            // not move.
            this.SetRefItemFocus();
        }

        /// <summary>
        /// 商品信息向上翻页的按钮事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnup1_Click(object sender, EventArgs e)
        {
            // Moves the item detail panel one page back; going back means a later page exists, so
            // isLastInfoPage is cleared. In this code, btnup1_Click is the only place that clears
            // it.
            if (ItemInfoPageNum > 0)
            {
                ItemInfoPageNum -= 1;
                ShowItemInfo(false);
                isLastInfoPage = false;
            }
            SetRefItemFocus();
        }

        /// <summary>
        /// 商品信息向下翻页的按钮事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btndown1_Click(object sender, EventArgs e)
        {
            // Moves forward only while the last page has not been reached; ShowItemInfo sets
            // isLastInfoPage when a page comes out short.
            if (!isLastInfoPage)
            {
                ItemInfoPageNum += 1;
                ShowItemInfo(false);
            }
            SetRefItemFocus();
        }

        /// <summary>
        /// 销售开单界面初始登陆后的状态显示栏目
        /// </summary>
        private void InitStatus()
        {
            // The two caption strings are system-parameter keys read through
            // Tools.GetStringSysPara, not text shown as it stands.
            string CaptionstrChangeUserName = "班次名称";
            string CaptionstrUserName = "操作员名称";
            string strMainTitle = Tools.GetStringSysPara("StoreType"); 

            // Four store-type values are mapped to localized resource strings; any other value is
            // shown as stored.
            switch (strMainTitle)
            {
                case "直营店":
                    strMainTitle = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0349;
                    break;
                case "加盟店":
                    strMainTitle = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0350;
                    break;
                case "直营专柜":
                    strMainTitle = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0351;
                    break;
                case "代销专柜":
                    strMainTitle = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0352;
                    break;
                default:
                    break;
            }
            
            string strChangeUserName = String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0032, Tools.GetStringSysPara(CaptionstrChangeUserName));
            string strUserName = String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0034, Tools.GetStringSysPara(CaptionstrUserName));
            string strShiftName = String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0036, strMainTitle);
            
            StatusLab.Text = strUserName + "  " + strShiftName + "  " + strChangeUserName;
            // When the formatted status reaches 15 characters, the bare parameter values are shown
            // instead of the formatted resource text.
            if (StatusLab.Text.Length >= 15)
            {
                StatusLab.Text = Tools.GetStringSysPara(CaptionstrUserName) + "  " + strMainTitle + "  " + Tools.GetStringSysPara(CaptionstrChangeUserName);
            }
        }
        /// <summary>
        /// 由于切换单据类型时会对冻结列进行清除，因此要想更改商品参照的参数值就只能写在此函数里面
        /// </summary>
        public void InitItemRef()
        {
            // Points refItem at the sale barcode template and limits the reference to rows where
            // fbitCanSale = 1. These settings are applied here because switching the receipt type
            // clears them.
            refItem.TempalteID = "Ref_BarCodeForSale";

            refItem.ParentCondition = "(fbitCanSale=1)";
            SetRefItemFocus();
        }

        /// <summary>
        /// 绘制门店名称
        /// </summary>
        private void StroeNamePanel_Paint(object sender, PaintEventArgs e)
        {
            // Draws the store name at (0, 15) with FontStoreName on every paint, creating a new
            // black brush each time.
            Graphics g = e.Graphics;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            g.DrawString(Tools.GetStringSysPara("StoreName"), FontStoreName, new SolidBrush(Color.Black), new PointF(0, 15));
        }

        /// <summary>
        /// 显示商品信息
        /// </summary>
        private void ShowRetailInfo()
        {
            // Clears refItem's name and ID when RowIndex is on the blank row (equal to the item
            // count) or negative. This is skipped only when the automatic VIP import pop-up is on
            // and there are no items.
            int i = RowIndex;

            if ((IsAutoPopVipImport() == false) || (this.objItemData.Count != 0))
            {
                if ((i.Equals(this.objItemData.Count)) || (i < 0))
                {
                    this.refItem.RefName = "";
                    this.refItem.RefID = "";
                }
            }
        }

        /// <summary>
        /// 初始化商品信息面板
        /// </summary>
        public void ShowItemInfo(bool IsInitItemInfo)
        {
            #region "解析开单右侧显示字段是否显示"
            // The IsShow attribute of Root/ItemInfoDisplay in the layout XML takes priority; the
            // IsItemInfoDisplay system parameter is used only when that node is absent. When
            // display is off, the method returns before any panel is touched.
            bool ItemInfoDisplay = false;
            XmlNode node1 = xmlDoc.SelectSingleNode("Root/ItemInfoDisplay");
            if (node1 != null)
            {
                ItemInfoDisplay = Tools.GetBoolColumnValue(node1.Attributes["IsShow"].Value);
            }
            else
            {
                ItemInfoDisplay = SysPara.GetBoolean("IsItemInfoDisplay");
            }
            if (!ItemInfoDisplay)
            {
                return;
            }
            // Swaps the logo table for ItemPanel and hides the paging buttons in flowLayoutPanel2
            // until the field count shows that more than one page is needed.
            this.tableLayoutPanel1.Visible = false;
            this.ItemPanel.Visible = true;
            flowLayoutPanel2.Visible = false;
            #endregion
            string itemid = "";

            try
            {
                // Layout is suspended while labels are reused or added; the finally block resumes
                // it, even after an early return.
                this.ItemPanel.SuspendLayout();

                #region "显示右侧商品信息"
                DataTable dt = this.myGridView.DataSource as DataTable;
                if (dt == null)
                {
                    return;
                }

                if (this.myGridView.CurrentCell == null)
                    return;

                // The grid row index is checked against objItemData's row count. When the current
                // cell sits on the trailing blank row, the row above is used. Example: 2 items
                // plus the blank row, with the current row at 2, gives 1. With only the blank row
                // the index becomes -1, and the initial logo is shown.
                int index = this.myGridView.CurrentCell.RowIndex;

                // if it is the last(empty) row , that means current cell is invalid
                if (index == ((DataTable)this.objItemData).Rows.Count - 1)
                    index = ((DataTable)this.objItemData).Rows.Count - 2;

                //no valid row, show the initial item info
                if (index <= -1)
                {
                    ShowInitItemInfo();
                    return;
                }

                //取商品ID
                if (dt.Columns.Contains("fchrItemID"))
                {
                    itemid = Tools.GetStringColumnValue(dt.Rows[index]["fchrItemID"]);
                }

                // An empty item ID leaves the panel as it is.
                if (itemid != "")
                {
                    //根据配置获取开单界面显示字段的属性值(字段名称，字段实际对应文档字段名称，字段类型如数量金额日期)

                    XmlNode Root = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                    // LineCount is computed once, while isInit is set: the panel height in
                    // 25-pixel rows, less the picture panel when it is visible, less 2. Example:
                    // height 400 and a picture panel of 150 give 250/25-2 = 8.
                    if (isInit)
                    {
                        if (this.flowLayoutPanel1.Visible)
                        {
                            LineCount = (this.ItemInfoPanel.Height - this.flowLayoutPanel1.Height) / 25 - 2;
                        }
                        else
                        {
                            LineCount = (this.ItemInfoPanel.Height) / 25 - 2;
                        }
                        isInit = false;
                    }
                    //拼商品信息的标题与内容
                    int TotalLines = 1;
                    int Lines = 0;
                    int UsedCount = 0;
                    for (int i = 0; i < Root.ChildNodes.Count; i++)
                    {
                        string strCaption = "";
                        string strMapName = "";
                        string strValue = "";
                        XmlNode node = Root.ChildNodes[i];
                        strCaption = Tools.GetStringAttribute(node as XmlElement, "Caption");
                        strMapName = Tools.GetStringAttribute(node as XmlElement, "MappingName");
                        bool isIVisition = GetItemInfoIsVisible(node);
                        bool IsInGrid = Tools.GetBoolAttribute(node as XmlElement, "IsInGrid");//商品货号和商品名称不论是否在表格中都在右侧显示
                        //从数据库读取该字段的数据，按正确的格式转换
                        string format = Tools.GetStringAttribute(node as XmlElement, "Format");
                        // A field is counted only when its MappingName is a column of the grid's
                        // table. It is displayable when it is visible and not already in the grid;
                        // item name and item code are always displayable.
                        if (dt.Columns.Contains(strMapName))
                        {
                            strValue = Tools.GetStringColumnValue(dt.Rows[index][strMapName]);

                            if ((isIVisition && (!IsInGrid)) || (strMapName.Equals("fchrItemName")) || (strMapName.Equals("fchrItemCode")))
                            {
                                if (TotalLines <= ItemInfoPageNum * LineCount)
                                {
                                    TotalLines++;
                                    continue;
                                }
                                else
                                {
                                    //需要将strValue根据不同的format，转换成字符串显示出来
                                    TotalLines++;
                                    // The loop stops once a page is full. TotalLines has already
                                    // been raised for the field that did not fit, so it then
                                    // counts one field beyond the page.
                                    if (UsedCount >= LineCount)
                                        break;
                                    Lines++;
                                    UControlLabelInfo ctrl = null;
                                    //首先查找已经存在的控件，不存在的才动态创建
                                    if (ItemPanel.Controls.Count >= Lines)
                                    {
                                        ctrl = (UControlLabelInfo)ItemPanel.Controls[Lines - 1];
                                    }
                                    else
                                    {
                                        ctrl = new UControlLabelInfo();
                                        this.ItemPanel.Controls.Add(ctrl);
                                    }

                                    ctrl.Name = strMapName;
                                    ctrl.CaptionFont = new System.Drawing.Font("微软雅黑", 9.0F,
                                System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));

                                    ctrl.CaptionForeColor = System.Drawing.Color.Black;
                                    ctrl.TextFont = new System.Drawing.Font("微软雅黑", 9.0F,
                                System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                                    ctrl.TextForeColor = System.Drawing.Color.Black;
                                    ctrl.ForeColor = System.Drawing.Color.Black;
                                    ctrl.Caption = strCaption + ":";
                                    ctrl.Visible = true;

                                    //再根据格式转换一下（保留N位小数）
                                    if (!strMapName.Equals("fchrItemCDef15") && !strMapName.Equals("fchrItemCDef16"))
                                    {
                                        switch (format)
                                        {
                                            case ("Q"):
                                                strValue = Tools.GetDblColumnValue(strValue).ToString(SysPara.FormatQuantity());
                                                break;

                                            case ("M"):
                                                strValue = Tools.GetDblColumnValue(strValue).ToString(SysPara.FormatMoney());
                                                break;
                                            case ("P"):
                                                strValue = Tools.GetDblColumnValue(strValue).ToString(SysPara.FormatPrice());
                                                break;
                                            case ("D"):
                                                if (strValue != string.Empty)
                                                {
                                                    strValue = Convert.ToDateTime(strValue).ToString(SysPara.FormatDate());
                                                }
                                                break;
                                            case ("T"):
                                                UFIDA.Retail.Utility.Logger.WriteLine("DateTime转换：" + strValue);
                                                if (strValue != string.Empty)
                                                {
                                                    strValue = Convert.ToDateTime(strValue).ToString(SysPara.FormatDateTime());
                                                }
                                                break;
                                            case ("0"):
                                            case ("1"):
                                            case ("2"):
                                            case ("3"):
                                            case ("4"):
                                            case ("5"):
                                            case ("6"):
                                                strValue = Tools.GetDblColumnValue(strValue).ToString("0." + new string('0', int.Parse(format)));
                                                break;

                                            default:
                                                break;
                                        }
                                    }
                                    //根据小数配置格式化显示自定义项某些字段
                                    if ((strMapName.Length >= 6) && (strMapName.Substring(0, 6) == "flotUB"))
                                    {
                                        string DecimalDigitsSql = string.Format("SELECT rdb.ftinDecimalDigits FROM RMUserDefBase rdb WHERE rdb.fchrDicDbName='{0}'", strMapName.Replace("'", "''"));
                                        object ftinDecimalDigits = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, DecimalDigitsSql);
                                        if (ftinDecimalDigits.ToString().Equals("")) ftinDecimalDigits = 0;
                                        if (strValue.Equals("")) strValue = "0";
                                        try
                                        {
                                            strValue = Convert.ToDouble(strValue).ToString("0." + new string('0', int.Parse(ftinDecimalDigits.ToString())));
                                        }
                                        catch (Exception ex)
                                        {
                                            Logger.WriteLine("IsInitItemInfo3:" + strValue + ex.ToString());
                                        }
                                    }
                                    // The same lookup serves fchrItemCDef13 and fchrItemCDef14,
                                    // but without an inner try. A failure here reaches the outer
                                    // catch, which logs it and stops filling the panel for this
                                    // call.
                                    if (strMapName.Equals("fchrItemCDef14") || strMapName.Equals("fchrItemCDef13"))
                                    {
                                        string DecimalDigitsSql = string.Format("SELECT rdb.ftinDecimalDigits FROM RMUserDefBase rdb WHERE rdb.fchrDicDbName='{0}'", strMapName.Replace("'", "''"));
                                        object ftinDecimalDigits = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, DecimalDigitsSql);
                                        if (ftinDecimalDigits.ToString().Equals("")) ftinDecimalDigits = 0;
                                        if (strValue.Equals("")) strValue = "0";
                                        strValue = Convert.ToDouble(strValue).ToString("0." + new string('0', int.Parse(ftinDecimalDigits.ToString())));
                                    }
                                    ctrl.ControlValue = strValue;
                                    ctrl.Size = new Size(ItemPanel.Width - 4, 17);

                                    ctrl.Padding = new Padding(0, 0, 0, 0);
                                    ctrl.Margin = new Padding(2, 2, 2, 2);
                                    UsedCount++;
                                }
                            }
                        }
                    }
                    // Labels beyond the ones used on this page are hidden, not removed, so later
                    // pages can reuse them.
                    if (ItemPanel.Controls.Count > Lines)
                    {
                        for (int i = Lines; i <= ItemPanel.Controls.Count - 1; i++)
                        {
                            ItemPanel.Controls[i].Visible = false;
                        }
                    }

                    // A page that is not filled is taken as the last page, which disables forward
                    // paging in btndown1_Click.
                    if (UsedCount < LineCount)
                    {
                        isLastInfoPage = true;
                    }
                    // TotalLines minus 1 is the number of displayable fields counted; the paging
                    // buttons appear only when that number exceeds one page.
                    if (TotalLines - 1 > LineCount)
                    {
                        flowLayoutPanel2.Visible = true;
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                Logger.WriteLine("取商品信息操作错误：" + ex.ToString());
            }
            finally
            {
                this.ItemPanel.ResumeLayout();
            }
        }

        /// <summary>
        /// 显示初始商品信息
        /// </summary>
        private void ShowInitItemInfo()
        {
            // Puts the logo back in the picture box and shows only the logo table, hiding the
            // detail panel, the paging buttons and the picture panel.
            this.ShowInitImage();

            this.ItemPanel.Visible = false;
            this.flowLayoutPanel2.Visible = false;
            this.flowLayoutPanel1.Visible = false;
            this.tableLayoutPanel1.Visible = true;
        }

        /// <summary>
        /// 数据格式化
        /// </summary>
        private void FormatValue(ref string Value, XmlNode node)
        {
            // Converts Value in place according to the node's Format attribute, without regard to
            // letter case. Q, P and M go through Convert.ToDecimal, which throws on non-numeric
            // text. D and T go through Convert.ToDateTime. An empty or unrecognized code,
            // including the digit codes that ShowItemInfo accepts, leaves Value unchanged.
            XmlElement element = node as XmlElement;
            DataGridViewCellStyle cellStyle = new DataGridViewCellStyle();
            string Align = Tools.GetStringAttribute(element, "Align");
            string Format = Tools.GetStringAttribute(element, "Format");

            switch (Format.ToUpper())
            {
                case "":
                    break;

                case "Q":
                    Value = Convert.ToDecimal(Value).ToString(SysPara.FormatQuantity());
                    break;

                case "P":
                    Value = Convert.ToDecimal(Value).ToString(SysPara.FormatPrice());
                    break;

                case "M":
                    Value = Convert.ToDecimal(Value).ToString(SysPara.FormatMoney());
                    break;

                case "D":
                    Value = Convert.ToDateTime(Value).ToString(SysPara.FormatDate());
                    break;

                case "T":
                    Value = Convert.ToDateTime(Value).ToString(SysPara.FormatDateTime());
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// 初始化商品明细面板的Logo图片
        /// </summary>
        private void ShowInitImage()
        {
            // Chooses the logo by UICultureName: zh-TW and en-US each have their own image; any
            // other culture gets the default picture.
            if (SysPara.GetString("UICultureName") == "zh-TW")
            {
                this.picItem.Image = UFIDA.Retail.RetailReceipt.Properties.Resources.picTW;
            }
            else if ((SysPara.GetString("UICultureName") == "en-US"))
            {
                this.picItem.Image = UFIDA.Retail.RetailReceipt.Properties.Resources.picEN;
            }
            else
            {
                this.picItem.Image = UFIDA.Retail.RetailReceipt.Properties.Resources.pic;
            }
        }

        /// <summary>
        /// 显示商品图片
        /// </summary>
        public void ShowItemImage()
        {
            // Shows the picture panel. The current item is found by the same blank-row adjustment
            // used in ShowItemInfo.
            this.tableLayoutPanel1.Visible = false;
            this.flowLayoutPanel1.Visible = true;
            string itemid = "";
            try
            {
                DataTable dt = this.myGridView.DataSource as DataTable;
                if (dt == null)
                {
                    return;
                }

                if (this.myGridView.CurrentCell == null)
                    return;

                int index = this.myGridView.CurrentCell.RowIndex;

                // if it is the last(empty) row , that means current cell is invalid
                if (index == ((DataTable)this.objItemData).Rows.Count - 1)
                    index = ((DataTable)this.objItemData).Rows.Count - 2;

                //no valid row, show the initial image
                if (index <= -1)
                {
                    ShowInitImage();
                    return;
                }

                //取商品ID
                if (dt.Columns.Contains("fchrItemID"))
                {
                    itemid = Tools.GetStringColumnValue(dt.Rows[index]["fchrItemID"]);
                }

                if (!String.IsNullOrEmpty(itemid))
                {
                    #region "取商品图片"
                    // ItemImageDic caches pictures by item ID, so the database is read once per
                    // item; a cached picture is shown directly.
                    if (this.ItemImageDic.ContainsKey(itemid))
                    {
                        Image img = null;
                        if (this.ItemImageDic.TryGetValue(itemid, out img))
                        {
                            this.picItem.Image = img;
                            this.picItem.SizeMode = PictureBoxSizeMode.Zoom;
                            this.picItem.Tag = itemid;
                        }
                        else
                        {
                            if (SysPara.GetString("UICultureName") == "zh-TW")
                            {
                                this.ItemImageDic.Add(itemid, UFIDA.Retail.RetailReceipt.Properties.Resources.picTW);
                            }
                            else if ((SysPara.GetString("UICultureName") == "en-US"))
                            {
                                this.ItemImageDic.Add(itemid, UFIDA.Retail.RetailReceipt.Properties.Resources.picEN);
                            }
                            else
                            {
                                this.ItemImageDic.Add(itemid, UFIDA.Retail.RetailReceipt.Properties.Resources.pic);
                            }
                            ShowInitImage();
                        }
                    }
                    else
                    {
                        // For an item not in the cache, fimgItemImage is read as a Base64 string,
                        // decoded to bytes and loaded with Image.FromStream. The MemoryStream
                        // stays open because GDI+ needs the stream for as long as the image
                        // exists. The loaded image is then cached.
                        StringBuilder strBudBegin = new StringBuilder();
                        strBudBegin.AppendFormat("SELECT fchrItemID,fimgItemImage,fchrFileName FROM ItemImage WITH(NOLOCK) WHERE fchrItemID='{0}'", itemid.Replace("'", "''"));
                        DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strBudBegin.ToString());
                        if (ds.Tables[0].Rows.Count > 0)
                        {
                            byte[] itemmage = Convert.FromBase64String(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fimgItemImage"]));
                            MemoryStream BK = new MemoryStream(itemmage);
                            Image img = Image.FromStream(BK);
                            this.picItem.Image = img;
                            this.picItem.SizeMode = PictureBoxSizeMode.Zoom;
                            this.picItem.Tag = itemid;
                            this.ItemImageDic.Add(itemid, img);
                        }
                        else
                        {
                            // When no picture row exists, the culture logo is cached under the
                            // item ID, so later selections hit the cache instead of querying
                            // again; ShowInitImage shows the logo now.
                            if (SysPara.GetString("UICultureName") == "zh-TW")
                            {
                                this.ItemImageDic.Add(itemid, UFIDA.Retail.RetailReceipt.Properties.Resources.picTW);
                            }
                            else if ((SysPara.GetString("UICultureName") == "en-US"))
                            {
                                this.ItemImageDic.Add(itemid, UFIDA.Retail.RetailReceipt.Properties.Resources.picEN);
                            }
                            else
                            {
                                this.ItemImageDic.Add(itemid, UFIDA.Retail.RetailReceipt.Properties.Resources.pic);
                            }
                            ShowInitImage();
                        }
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as a decode or image-load error, is only logged; the picture
                // box keeps whatever it showed before.
                Logger.WriteLine("调用外部方法失败(UFIDA.Retail.DisplayImage.FrmItemImageView.ShowItemImage)：" + ex.ToString());
            }
        }

        /// <summary>
        /// 重载快捷键命令
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="keyData"></param>
        /// <returns></returns>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            //实现快捷键上下翻页
            if (keyData == Keys.Next)
            {
                btnDown_Click(null, null);
                return true;
            }
            if (keyData == Keys.Prior)
            {
                btnUp_Click(null, null);
                return true;
            }

            // Keys.ToString() on a combination yields text such as "S, Control". The checks below
            // look at the number of comma-separated parts and at the length of the first part,
            // which is the key name. Example: "S, Control" has two parts and a first part of
            // length 1, giving Ctrl "Control" and Key "S".
            string strKey = keyData.ToString();
            string Alt = "";
            string Ctrl = "";
            string Key = "";

            //WARNING:这里的逻辑判断异常复杂，在增加配置的同时，尽量参考XML中的单据动作表中规定的数据
            if (strKey.Contains("Alt") && strKey.Contains("Control")
                && strKey.Split(",".ToCharArray()).Length > 2)
            {
                int AltLength = strKey.Split(",".ToCharArray())[0].Length;
                if (AltLength.Equals(1))
                {
                    Alt = "Alt";
                    Ctrl = "Control";
                    Key = strKey.Split(",".ToCharArray())[0];
                }
            }
            if (strKey.Contains("Control"))
            {
                int CtrlLength = strKey.Split(",".ToCharArray())[0].Length;
                if (CtrlLength.Equals(1)
                    && strKey.Split(",".ToCharArray()).Length == 2)
                {
                    Ctrl = "Control";
                    Key = strKey.Split(",".ToCharArray())[0];
                }
            }
            if (strKey.Contains("Alt"))
            {
                int AltLength = strKey.Split(",".ToCharArray())[0].Length;
                if (AltLength.Equals(1)
                    && strKey.Split(",".ToCharArray()).Length == 2)
                {
                    Alt = "Alt";
                    Key = strKey.Split(",".ToCharArray())[0];
                }
            }
            // A bare function key such as "F5" or "F12" is a single part of length 2 or 3 and
            // becomes Key with no modifiers.
            int FLength = strKey.Split(",".ToCharArray())[0].Length;
            if (FLength.Equals(2) || FLength.Equals(3))
            {
                if(strKey.Split(",".ToCharArray()).Length ==1)
                    Key = strKey;
            }
            //按逗号截取字符串后类似"Control,F5"这种功能键组合不在此处处理
            if (strKey.Contains("Control"))
            {
                int SLength = strKey.Split(",".ToCharArray()).Length;
                if (SLength.Equals(2) || strKey.Split(",".ToCharArray()).Length.Equals(3))
                {
                    if (!(strKey.Split(",".ToCharArray())[0].Length > 1 && strKey.Split(",".ToCharArray())[0].Length < 4
                        && strKey.Split(",".ToCharArray())[0].Contains("F")))
                    {
                        if (strKey.Contains("Alt"))
                        {
                            Alt = "Alt";
                        }
                        Ctrl = "Control";
                        Key = strKey.Split(",".ToCharArray())[0];
                    }
                }
            }
            // Escape and Delete are passed through as Key with no modifiers.
            if (strKey.Equals("Escape") || strKey.Equals("Delete"))
            {
                Key = strKey;
            }
            if (!Key.Equals(""))
            {

                // Looks up Root/单据功能描述区/功能键 by its Ctrl, Alt and Key attributes. An absent
                // modifier is matched as an empty string, so an XML entry must carry Ctrl='' or
                // Alt='' explicitly; a missing attribute never matches.
                string sXpath = String.Format("Root/单据功能描述区/功能键[@Ctrl='{0}'][@Alt='{1}'][@Key='{2}']", Ctrl, Alt, Key);
                XmlNode node = this.xmlDoc.SelectSingleNode(sXpath);
                if (node != null)
                {
                    #region "判断收款界面是否已经打开 如果打开快捷键失效"
                    // While the payment form instance is visible, a matched shortcut is consumed
                    // without running anything.
                    if (FormPay.instance != null && FormPay.instance.Visible)
                    {
                        return true;
                    }
                    #endregion
                    this.myShortCut_ShortCutClick(node);
                    return true;
                }
            }
            // An unmatched Tab is consumed here, so it never moves focus between this form's
            // controls.
            if (Key == "Tab")
            {
                return true;
            }
            // Keys not handled above go to the base implementation.
            return base.ProcessCmdKey(ref msg, keyData);
        }
        #endregion
    }

}
