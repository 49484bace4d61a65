/*
 * Part of the retail sale form that manages the item grid and its surroundings: a loading overlay
 * at startup, focus and enabling of controls, the shortcut highlight for the current sale mode,
 * and the customer line display and second screen. It starts a fresh bill by swapping in a new
 * item table and resetting the per-bill state. It also writes the grid's column order and widths
 * back into the receipt XML template, and adds or removes rows for items that arrive as XML
 * through the data conduit. Weights from a digital scale are passed to the UI thread with Invoke
 * and become the quantity of the current line, after which totals and displays are refreshed. Most
 * methods read or change shared form state such as objItemData, RowIndex, refItem, uc3 and
 * objMdlDisInfo, so that state must be set up before they are called.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Components.NewControls;
using UFIDA.Retail.Report;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.ReadCardEquipment;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.DBResource;
using System.Threading;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using System.Collections;
using System.Xml.Linq;
using System.Drawing.Drawing2D;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using UFIDA.Retail.RetailReceipt.Properties;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail : Form, ICheckableForm, IDataWindow
    {
         
        /// <summary>
        /// Runs on the UI thread when backgroundWorker1 reports progress. Only the value 1 does
        /// anything: it shows a modal loading overlay while dowith runs on a separate thread.
        /// </summary>
        private void backgroundWorker1_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            if (e.ProgressPercentage == 1)
            {
                // The overlay is a borderless form whose white background is also its transparency
                // key, so only the animated image shows. It is sized to the 190 by 14 image and
                // centred on the screen.
                Form dlg = new Form();
                dlg.ShowInTaskbar = false;
                dlg.TransparencyKey = Color.White;
                dlg.BackColor = Color.White;
                dlg.FormBorderStyle = FormBorderStyle.None;
                // The worker thread starts from Shown rather than before ShowDialog, so the
                // overlay is already visible when loading begins. resultCallBack is set first so
                // the loading side has a way to close it.
                dlg.Shown += new EventHandler(delegate(object s, EventArgs se)
                {
                    resultCallBack = delegate
                    {
                        // This check lets the callback run more than once, or after the overlay is
                        // gone, without touching a disposed form.
                        if (dlg != null && !dlg.IsDisposed)
                        {
                            dlg.Close();
                        }
                    };

                    // dowith runs on its own thread, not the UI thread, so the UI thread stays
                    // free to run the overlay's modal loop.
                    ThreadStart ts = new ThreadStart(dowith);
                    Thread loadData = new Thread(ts);
                    loadData.Start();
                });
                picAnimation = new PictureBox();
                picAnimation.Size = new Size(190, 14);
                picAnimation.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.Loader0;
                picAnimation.BorderStyle = BorderStyle.None;
                picAnimation.Location = new Point(0, 0);
                dlg.Size = picAnimation.Size;
                dlg.StartPosition = FormStartPosition.CenterScreen;
                dlg.Controls.Add(picAnimation);
                picAnimation.Show();
                // ShowDialog blocks here until the overlay closes, so everything below runs only
                // after that.
                dlg.ShowDialog();

                // On touch panels the item picker is built only after the overlay closes. When
                // promotions are shown, the promotion tab and its picker are built too.
                if(SysPara.GetBoolean("IsTouchPanel"))
                {
                    // DoEvents lets pending messages run before the picker is built.
                    Application.DoEvents();
                    ShowItemPicker();
                    if (IsShowSalesPromotion)
                    {
                        tabControlRight.TabPages.Add(tabPromotion);
                        ShowPromotionPicker();
                    }
                }
                ShowCursorLocation(false, false);
                dlg.Activate();
            }

        }

        /// <summary>
        /// Puts the cursor in the field that takes the next entry. Both settings are true only on a
        /// touch panel with AutoJumpNextLine on; then the uc3 text box gets focus. Otherwise
        /// refItem gets focus with its text selected. With both settings on but no uc3, nothing is
        /// focused.
        /// </summary>
        public  void SetRefItemFocus()
        {
            if (!Tools.GetBoolSysPara("IsTouchPanel") || !Tools.GetBoolSysPara("AutoJumpNextLine"))
            {
                this.refItem.Select();
                this.refItem.Focus();
                refItem.SelectAll();
            }
            if (uc3 != null && Tools.GetBoolSysPara("IsTouchPanel") && Tools.GetBoolSysPara("AutoJumpNextLine"))
            {
                uc3.TextBox.TextBox.Focus();
                uc3.TextBox.TextBox.SelectAll();
            }
        }

        /// <summary>
        /// Does nothing while no item picker has been created.
        /// </summary>
        public void CloseIngedirentPanel()
        {
            if (frmItemPicker != null)
            {
                frmItemPicker.CloseIngedirent();
            }
        }

        public void HideItemInfoPanel()
        {
            ItemInfoPanel.Visible = false;
        }
        public void ShowItemInfoPanel()
        {
            ItemInfoPanel.Visible = true;
        }

        public void OpenCardScanner()
        {  
            
        }
        public void CloseCardScanner()
        {
            
        }

        /// <summary>
        /// Walks the control tree from c downward, setting Enabled on the known button, reference,
        /// text box and label types and leaving other types alone. A FormPay met as a child is
        /// skipped with its whole subtree, so the payment panel keeps its state. A FormPay passed
        /// in as c is not changed itself, but its children are still visited.
        /// </summary>
        public void SetButtonEnable(Control c, bool isEnable)
        {
            if (!(c is FormPay))
            {
                if (c is UButton)
                    (c as UButton).Enabled = isEnable;
                if (c is URefControl)
                    (c as URefControl).Enabled = isEnable;
                if (c is UTextBox)
                    (c as UTextBox).Enabled = isEnable;

                if (c is ExButton)
                    (c as ExButton).Enabled = isEnable;
                if (c is ExRefControl)
                    (c as ExRefControl).Enabled = isEnable;
                if (c is ExTextBox)
                    (c as ExTextBox).Enabled = isEnable;

                if (c is ULabelControl)
                    (c as ULabelControl).Enabled = isEnable;
            }
            // Each child recurses in turn, so every descendant of c is reached except those under
            // a skipped FormPay.
            foreach (Control c_ in c.Controls)
            {
                if (!(c_ is FormPay))
                {
                    if (c_ is UButton)
                        (c_ as UButton).Enabled = isEnable;
                    if (c is URefControl)
                        (c as URefControl).Enabled = isEnable;
                    if (c is UTextBox)
                        (c as UTextBox).Enabled = isEnable;

                    if (c is ExButton)
                        (c as ExButton).Enabled = isEnable;
                    if (c is ExRefControl)
                        (c as ExRefControl).Enabled = isEnable;
                    if (c is ExTextBox)
                        (c as ExTextBox).Enabled = isEnable;

                    if (c is ULabelControl)
                        (c as ULabelControl).Enabled = isEnable;
                    SetButtonEnable(c_, isEnable);
                }
            }
        }


        /// <summary>
        /// Refreshes the totals, the mode highlight and the button texts, then resets item-info
        /// paging to the start: page 0, no lines, not the last page. The initial item info is
        /// redrawn only while the item panel is hidden.
        /// </summary>
        public void SetStateDiplayTotal()
        {
            DiplayTotal();
            SetState();
            setHangBtnText();
            setGridViewDirectionBtnShow();
            ItemInfoPageNum = 0;
            LineCount = 0;
            isLastInfoPage = false;
            isInit = true;
            if (!ItemPanel.Visible)
            ShowInitItemInfo();
        }

        /// <summary>
        /// Sends the current line and the bill totals to the customer line display and to the
        /// second screen. State 2, a negative RowIndex or an empty table clears both displays
        /// instead.
        /// </summary>
        public void ShowDisplay(int state) //state:（聚焦，失去，退出）
        {
            // The line display device is fetched lazily, once the bill has exactly one row.
            if (disPlayControl == null && objItemData.Count == 1)
            {
                disPlayControl = NPos.DeviceManager.getLineDisplayExt();
            }
            int index = RowIndex;
            if (index < 0 || state == 2 || objItemData.Count.Equals(0))
            {
                if (disPlayControl != null)
                {
                    disPlayControl.DisplayFormatedText(null, 2);
                }
                UFIDA.Retail.Common.Tools.DisplayDoubleScreen(null);
                return;
            }
            // Values of a deleted DataRow cannot be read, so in that case the second screen gets
            // only the bill data and no line.
            if (objItemData.Rows[index].RowState != DataRowState.Deleted)
            {
                ModelItem item = objItemData[index];
                // A row with an empty item id is the blank input row; the display then falls back
                // to the line above it.
                if (item.ItemID == string.Empty)
                {
                    // Only one step back is tried. If there is no line above, or that line is also
                    // blank, neither display is updated.
                    index--;
                    if (index < 0)
                    {
                        return;
                    }
                    item = objItemData[index];
                    if (item.ItemID == string.Empty)
                        return;
                }
                // DataTotals runs first so that QuantityTotal and FactSellMoneyTotal include the
                // current line.
                objItemData.DataTotals();
                string ItemName = item.ItemName;
                // Prices and the line amount use the price format, quantities use the quantity
                // format and the bill total uses the money format, so each value shows the
                // decimals set for its kind.
                string Amount = item.FactSellMoney.ToString(SysPara.FormatPrice());
                string Price = item.DisUnitPrice.ToString(SysPara.FormatPrice());
                string quotePrice = item.QuotePrice.ToString(SysPara.FormatPrice());
                string Quantily = item.Quantity.ToString(SysPara.FormatQuantity());
                string TotalQuantity = objItemData.QuantityTotal.ToString(SysPara.FormatQuantity());
                string TotalAmount = objItemData.FactSellMoneyTotal.ToString(SysPara.FormatMoney());
                // Records which row was last shown on the displays.
                this.isExistShow = index;
                //显示LineDisplay方法一
                Hashtable dataText = new Hashtable();
                // The keys name the fields handed to the line display, and state is passed through
                // unchanged.
                dataText.Add("ItemName", ItemName);
                dataText.Add("Price", Price);
                dataText.Add("QuotePrice", quotePrice);
                dataText.Add("Quantity", Quantily);
                dataText.Add("TotalQuantity", TotalQuantity);
                dataText.Add("TotalAmount", TotalAmount);
                if (disPlayControl != null)
                {
                    disPlayControl.DisplayFormatedText(dataText, state);
                }

                // The second screen gets the whole bill under RetailInfo, plus the line's code,
                // name, unit, quantity, price and amount, and the two bill totals.
                Dictionary<string, object> dictInfo = new Dictionary<string, object>();
                dictInfo.Add("RetailInfo", ItemData);
                dictInfo.Add("ItemCode", item.ItemCode);
                dictInfo.Add("ItemName", ItemName);
                dictInfo.Add("UnitName", item.UnitName);
                dictInfo.Add("Quantity", Quantily.ToString());
                dictInfo.Add("Price", Price.ToString());
                dictInfo.Add("FactSellMoney", Amount.ToString());
                dictInfo.Add("FactSellMoneyTotal", TotalAmount);
                dictInfo.Add("QuantityTotal", TotalQuantity);
                UFIDA.Retail.Common.Tools.DisplayDoubleScreen(dictInfo);
            }
            else
            {
                objItemData.DataTotals();
                UFIDA.Retail.Common.Tools.DisplayDoubleScreen(new Dictionary<string, object>() { { "RetailInfo", ItemData } });
            }
        }

        /// <summary>
        /// Highlights the shortcut that matches the bill's mode and locks or unlocks the VIP and
        /// owe search buttons. Presell states 1 and 2 highlight PresellBill, 3 and 4 highlight
        /// Shipment, and 5 and 6 highlight PresellBack. States 3 to 6 also disable the searches.
        /// Any other positive state changes nothing.
        /// </summary>
        public void SetState()
        {
            // Keeps the item picker's sale state in step with the bill.
            if (frmItemPicker != null)
            {
                frmItemPicker.SellState = ItemData.PresellState;
            }
            if (objItemData.PresellState > 0)
            {
                switch (objItemData.PresellState)
                {
                    case 1:
                    case 2:
                        foreach (Control c1 in leftUp.Controls)
                        {
                            if (c1.Name.Equals("PresellBill"))
                                ChangeColor(c1);
                        }
                        break;
                    case 3:
                    case 4:
                        foreach (Control c1 in leftUp.Controls)
                        {
                            if (c1.Name.Equals("Shipment"))
                            {
                                ChangeColor(c1);
                                if (objItemData.PresellState == 4 || objItemData.PresellState == 3)
                                {
                                    this.VipSearchTxt.TextBox.TextBox.Enabled = false;
                                    this.VipSearchTxt.SelectButton.Enabled = false;
                                    this.VipSearchTxt.ClearButton.Enabled = false;
                                    this.OweSearch.SelectButton.Enabled = false;
                                    this.OweSearch.ClearButton.Enabled = false;
                                }
                            }
                        }
                        break;
                    case 5:
                    case 6:
                        foreach (Control c1 in leftUp.Controls)
                        {
                            if (c1.Name.Equals("PresellBack"))
                            {
                                ChangeColor(c1);
                                if (objItemData.PresellState == 5 || objItemData.PresellState == 6)
                                {
                                    this.VipSearchTxt.TextBox.TextBox.Enabled = false;
                                    this.VipSearchTxt.SelectButton.Enabled = false;
                                    this.VipSearchTxt.ClearButton.Enabled = false;
                                    this.OweSearch.SelectButton.Enabled = false;
                                    this.OweSearch.ClearButton.Enabled = false;
                                }
                            }
                        }
                        break;
                }
            }
            else
            {
                // Ordinary sale: every shortcut except picture boxes loses its highlight and goes
                // back to black on light blue, and the searches are enabled again.
                if (ItemData.IsSaleState == true)
                {
                    foreach (Control c1 in leftUp.Controls)
                    {
                        // Every control in leftUp that is not a PictureBox is cast to
                        // UControlShortCutNew, so any other type there would throw.
                        if (!(c1.GetType().ToString().Equals("System.Windows.Forms.PictureBox")))
                        {
                            ((UControlShortCutNew)c1).IsHightLight = false;
                            c1.ForeColor = Color.Black;
                            c1.BackColor = Color.FromArgb(216, 229, 242);
                            this.VipSearchTxt.TextBox.TextBox.Enabled = true;
                            this.VipSearchTxt.SelectButton.Enabled = true;
                            this.VipSearchTxt.ClearButton.Enabled = true;
                            this.OweSearch.SelectButton.Enabled = true;
                            this.OweSearch.ClearButton.Enabled = true;
                        }
                    }
                }
                else
                {
                    // Return or exchange: the ChangeStatus shortcut is highlighted. The searches
                    // are disabled only for Change and ExchangeBack.
                    foreach (Control c1 in leftUp.Controls)
                    {
                        if (c1.Name.Equals("ChangeStatus"))
                        {
                            ChangeColor(c1);
                            if (ItemData.CurReturnType == ReturnType.Change || ItemData.CurReturnType == ReturnType.ExchangeBack)
                            {
                                this.VipSearchTxt.TextBox.TextBox.Enabled = false;
                                this.VipSearchTxt.SelectButton.Enabled = false;
                                this.VipSearchTxt.ClearButton.Enabled = false;
                                this.OweSearch.SelectButton.Enabled = false;
                                this.OweSearch.ClearButton.Enabled = false;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Marks a shortcut as highlighted, with light blue text on a near-white background and
        /// border. c1 must be a UControlShortCutNew or the cast throws.
        /// </summary>
        public void ChangeColor(Control c1)
        {
            ((UControlShortCutNew)c1).IsHightLight = true;
            ((UControlShortCutNew)c1).HightLightForeColor = Color.FromArgb(95, 189, 234);
            ((UControlShortCutNew)c1).HightLightBackColor = Color.FromArgb(242, 247, 253);
            ((UControlShortCutNew)c1).HightLightBorderColor = Color.FromArgb(242, 247, 253);
        }

        /// <summary>
        /// Delivers a key to the grid and then hands focus back to the item input. SendKeys goes to
        /// the focused control, so the grid gets focus first, and DoEvents lets the key be handled
        /// before focus moves on.
        /// </summary>
        private void DealGridKeys(object sender, string key)
        {
            myGridView.Focus();
            Application.DoEvents();
            System.Windows.Forms.SendKeys.Send(key);
            System.Windows.Forms.Application.DoEvents();
            this.refItem.Select();
            refItem.Focus();
        }

        //复制模板
        public void CopyTemplate()
        {
            // Replaces the temporary receipt template with a fresh copy of the receipt template;
            // both paths are resolved under DataPath through GetTemplateFileFullName. The old copy
            // is deleted first because File.Copy without overwrite throws when the target exists.
            // If the source is missing, no copy is left. Both files are set to Normal so a
            // read-only flag cannot block a later delete or save.
            try
            {
                string DestTemplateName = string.Format("{0}\\xml\\Receipt\\单据_零售单临时模板.xml", Tools.GetStringSysPara("DataPath"));
                string SrcTemplateName = string.Format("{0}\\xml\\Receipt\\单据_零售单模板.xml", Tools.GetStringSysPara("DataPath"));
                DestTemplateName = Tools.GetTemplateFileFullName(DestTemplateName);
                SrcTemplateName = Tools.GetTemplateFileFullName(SrcTemplateName);
                if (System.IO.File.Exists(DestTemplateName))
                    System.IO.File.Delete(DestTemplateName);
                if (System.IO.File.Exists(SrcTemplateName))
                {
                    System.IO.File.Copy(SrcTemplateName, DestTemplateName);
                    System.IO.File.SetAttributes(DestTemplateName, System.IO.FileAttributes.Normal);
                    System.IO.File.SetAttributes(SrcTemplateName, System.IO.FileAttributes.Normal);
                }
            }
            catch (System.Exception ex)
            {
            }
        }
        /// <summary>
        /// Writes the grid's current column order and widths back into the receipt template file,
        /// so the on-screen layout is reused when the template is loaded again.
        /// </summary>
        public void SaveConsumStyle()
        {
            //Xml编辑时需要的模板名称
            try
            {
                string TemplateName = "单据_零售单模板";
            
                string consumTmpFile = Tools.GetTemplateFileFullName(string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), TemplateName));
            
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.Load(consumTmpFile);
                // Language resources are applied to the loaded document before it is saved, so the
                // saved file holds the document as it is after that step.
                Tools.ApplyXmlResource(xmldoc, Tools.GetResFile(consumTmpFile, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                string columnName = "";
                string newWidth = "";
                XmlNode tempNode = xmldoc.SelectSingleNode("/Root/开单实体区/SingleItem");
                XmlNode columnNode = null;
                XmlNode columnNodeTemp = null;
                // The clone gives an unchanged view of the columns to search while tempNode is
                // reordered in place.
                XmlNode itemNodeBackup = tempNode.Clone();
                Hashtable htGridCloumnsOrder = new Hashtable();
                // Maps each display index to "name^width". The loop below reads keys 0 upward, so
                // display indexes must run from 0 without gaps; a missing index makes ToString
                // throw, and the catch then ends the method without saving.
                for (int i = 0; i < myGridView.Columns.Count; i++)
                {
                    htGridCloumnsOrder.Add(myGridView.Columns[i].DisplayIndex, myGridView.Columns[i].Name + "^" + myGridView.Columns[i].Width.ToString());
                }
                for (int i = 0; i < htGridCloumnsOrder.Keys.Count; i++)
                {
                    columnName = htGridCloumnsOrder[i].ToString().Split("^".ToCharArray())[0].ToLower();
                    newWidth = htGridCloumnsOrder[i].ToString().Split("^".ToCharArray())[1];
                    // For display position i, the column whose MappingName matches is found at j.
                    // It gets the new width and is put at i, and the node that was at i moves to
                    // j. Example: the template is [A, B] and the grid shows B (width 120) then A
                    // (width 80). At i=0, B is found at j=1, giving [B120, A]. At i=1, A is found
                    // at j=1 and its width is set, giving [B120, A80].
                    for (int j = 0; j < itemNodeBackup.ChildNodes.Count; j++)
                    {
                        if (Tools.GetStringAttribute(itemNodeBackup.ChildNodes[j] as XmlElement, "MappingName").ToLower().Equals(columnName))
                        {
                            columnNode = itemNodeBackup.ChildNodes[j].Clone();
                            columnNode.Attributes["Width"].Value = newWidth;
                            columnNodeTemp = tempNode.ChildNodes[i].Clone();
                            tempNode.ReplaceChild(columnNode, tempNode.ChildNodes[i]);
                            if (i != j)
                                tempNode.ReplaceChild(columnNodeTemp, tempNode.ChildNodes[j]);
                            // The lookup copy is refreshed after each swap, so j is found against
                            // the current order.
                            itemNodeBackup = tempNode.Clone();
                            break;
                        }
                    }
                }
                xmldoc.Save(consumTmpFile);
            }
            catch (System.Exception ex)
            {
            }
        }

        /// <summary>
        /// Starts an empty bill. It clears the per-bill flags, numbers, VIP data, discount info and
        /// return lists, and binds the grid to a new item table. The new table takes over the XML
        /// column layout, is linked to refItem and the grid, and sits in a new DataSet.
        /// </summary>
        public void CreateNewBill()
        {
            this.PickUpSelfDoing = false;
            this.isGathering = false;
            ReceiptNo = "";
            SaleTypeName = "";
            isSaleBack = false;
            IsSaleByVipPoint = false;
            ClearVipInfo();
            RowEditPanel.Visible = false;
            ShowInitItemInfo();
            ItemData.backID = string.Empty;
            ItemData _objItemData = new ItemData();
            _objItemData.XmlItemNode = objItemData.XmlItemNode;
            _objItemData.RefControl = refItem;
            _objItemData.ItemGridView = myGridView;
            objItemData = _objItemData;
            objDS = new DataSet();
            this.objDS.Tables.Add(objItemData);
            objMdlRetailVouch = new ModelRetailVouch();
            objMdlDisInfo.CreateNewMdlDisInfo(true);
            refItem.Reset();
            SysPara.SetSysPara("选择的营业员ID", "");
            SysPara.AddSysPara("退订原因ID", "");
            // The item input goes back to the sale barcode reference, limited to items with
            // fbitCanSale=1.
            refItem.TempalteID = "Ref_BarCodeForSale";
            refItem.ParentCondition = "(fbitCanSale=1)";
            myGridView.DataSource = objItemData;
            // The displays are refreshed at once, so the customer no longer sees the previous
            // bill.
            ShowDisplay(0);
            DealSuspendID = "";
            SetMultiSelect();
            //清空会员信息
            VipOperate.dsVipInfo = new DataSet();
            VipOperate.VipOnLine = false;
            #region 重置权限（材料：用完某工号，改变此工号权限，该权限延续到下一单，故要清空，重新连数据库获取一次权限）
            if (ItemData.IsSetAllowReturn)
            {
                ItemData.IsSetAllowReturn = false;
                string _OperID = Tools.GetStringSysPara("操作员ID");
                // The operator ID has its quotes doubled. When the operator row is found, its
                // three flags are copied into system parameters, with fbitAllowChange going into
                // the fbitReturnMustRefer parameter. If nothing is read, the parameters keep their
                // values, but the flag above is already cleared.
                string sql = string.Format(@"SELECT fbitAllowReturn,fbitAllowChange,fbitAllowNegative FROM Operator WITH(NOLOCK)  WHERE  fchrId='{0}'", (_OperID ?? string.Empty).Replace("'", "''"));
                IDataReader dr = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text, sql);
                if (dr != null && dr.Read())
                {
                    SysPara.SetSysPara("fbitAllowReturn", dr["fbitAllowReturn"].ToString());
                    SysPara.SetSysPara("fbitReturnMustRefer", dr["fbitAllowChange"].ToString());
                    SysPara.SetSysPara("fbitAllowNegative", dr["fbitAllowNegative"].ToString());
                }
            }
            #endregion
            //先默认散件销售
            frmFreeItems.dtOldSerialNo = null;
            frmFreeItems.dtOldSavingCardNO = null;
            // Sale is the default mode for every new bill.
            CurReturnType = ReturnType.Sale;
            SetBillHead(true);
            DoneBack.Clear();
            DoneSale.Clear();
            if (LargessQuantityDt != null)
            {
                LargessQuantityDt.Clear();
            }
            // Touch panels reset the picker's item range and switch back to the item tab.
            if (Tools.GetBoolSysPara("IsTouchPanel"))
            {
                ItemData.ItemRangeSQL = "";
                UpdateItemPicker();
                tabControlRight.SelectTab(tabItem);
            }
            if (uc3 != null)
            {
                // uc3 gets both a zero value and a zero text, so it shows 0.00 for the new bill.
                uc3.ControlValue = "0";
                uc3.TextBox.Text = "0.00";
            }
            ItemData.IsSaleState = true;
            ItemData.CurReturnType = ReturnType.Sale;
            ChangeNoDoing = false;
            IsWXPayBack = false;
            this.ucRetailInfo.Money = 0;
            this.ucRetailInfo.TotalMoney = 0;
            this.ucRetailInfo.DiscountMoney = 0;
            this.ucRetailInfo.Quantity = 0;
            // When promotions are shown, the promotion discount runs for the empty bill;
            // IsQueryData is reset after that call either way.
            if(IsShowSalesPromotion)
            this.RetailBillEvents.ItemDiscount("SalesPromotion");
            SalesPromotionGroup.IsQueryData = false;
            RestoreSet();
        }
        
        /// <summary>
        /// Only turns multi-select on. When IsRetailMultiSelect is off, refItem keeps whatever
        /// setting it already had.
        /// </summary>
        public void SetMultiSelect()
        {
            bool multi = SysPara.GetBoolean("IsRetailMultiSelect");
            if (multi)
            {
                refItem.MultiSelect = 1;
                refItem.SelectedPanelVisible = true;
            }
        }

        #region IDataWindow 数据中转

        //数据中转-添加
        public void DataConduitInsert(System.Xml.XmlNode root, ref string message)
        {
            //唯一确定行的main ID （本窗口为BarCode ）
            string strMain_ID = root.Attributes["id"].Value;
            //绑定的参照主ID
            string mapping_ID = root.Attributes["idMapped"].Value;
            // The id, idMapped and itemCode attributes must all be present, or reading Value
            // throws.
            string strItemCode = root.Attributes["itemCode"].Value;

            DataRow[] Rows = null;
            // Duplicates are checked only when both the mapping column and the main ID are given;
            // otherwise the same item can be added again.
            if (!mapping_ID.Equals("") && !strMain_ID.Equals(""))
            {
                Rows = objItemData.Select(string.Format("fchrItemCode='{0}' and {1}='{2}'", strItemCode, mapping_ID, strMain_ID));
            }
            if (Rows != null && Rows.Length > 0)
            {
                message = "商品已存在！";
                return;
            }
            DataSet ds;
            string XmlOfNode;
            using (SqlConnection conn = new SqlConnection(Tools.GetStringSysPara("SysConn")))
            {
                //取出数据
                string sql = "";
                string selectColumns = string.Empty;
                // Reads the ItemForSale reference setup: the first query gives the source table,
                // the second the fields to select and their display names.
                sql = string.Format("SELECT * FROM ReferSet WITH(NOLOCK)  WHERE fchrReferName='{0}';SELECT * FROM ReferSets WITH(NOLOCK)  WHERE fchrReferName='{0}'", "ItemForSale");

                DataSet dsRefSetType = SqlAccess.ExecuteDataset(conn, CommandType.Text, sql);
                StringBuilder sbSelectColumns = new StringBuilder();
                foreach (DataRow drSelect in dsRefSetType.Tables[1].Rows)
                {
                    // selectColumns is empty on the first pass and a comma afterwards, so fields a
                    // and b with names x and y yield "a AS x,b AS y".
                    sbSelectColumns.AppendFormat("{0}{1} AS {2}", selectColumns, drSelect["fchrFieldName"], drSelect["fchrDescription"]);
                    if (selectColumns == string.Empty)
                        selectColumns = ",";
                }
                sql = string.Format("SELECT {0} FROM {1} WITH(NOLOCK) WHERE fchrItemCode='{2}'"
                    , sbSelectColumns, dsRefSetType.Tables[0].Rows[0]["fchrTableName"], (strItemCode ?? string.Empty).Replace("'", "''"));///取出数据

                // The DataSet is named Root and the table DTDetail, so GetXml returns the rows
                // wrapped in a Root element.
                ds = new DataSet("Root");
                SqlAccess.FillDataset(conn, CommandType.Text, sql, ds, "DTDetail");
                // If no item row matches, the method sets an error message and adds nothing.
                if (ds.Tables["DTDetail"].Rows.Count <= 0)
                {
                    message = "输入商品错误！";
                    return;
                }
                XmlOfNode = ds.GetXml();
                ds.Clear(); ds.Dispose();
            } 

            // The item table gets the current receipt header before the line is filled.
            objItemData.mainRetailVouch = ModelRetailVouch;
            bool isFillFailed = false;
            // Substring drops the Root wrapper. "<Root>" is 6 characters and "</Root>" is 7, so 6
            // are cut from the start and 13 from the length, leaving the DTDetail elements for
            // FillControl.
            FillControl(null, ref isFillFailed, XmlOfNode.Substring(6, XmlOfNode.Length - 13).Trim(), false);
            if (isFillFailed)
            {
                message = "商品不符合规范";
                return;
            }
            //数据中转-赋值绑定参照的MainID
            if (!mapping_ID.Equals("") && objItemData.Columns.Contains(mapping_ID))
                objItemData.Rows[objItemData.Rows.Count - 2][mapping_ID] = strMain_ID;
        }

        //数据中转-删除
        public void DataConduitDelete(System.Xml.XmlNode root, ref string message)
        {
            // Removes every row that matches both the item code and the mapped ID. With an empty
            // idMapped, nothing is searched and the item is reported as missing.
            string strMain_ID = root.Attributes["id"].Value;
            string mapping_ID = root.Attributes["idMapped"].Value;
            string strItemCode = root.Attributes["itemCode"].Value;
            DataRow[] Rows = null;
            if (!mapping_ID.Equals(""))
            {
                Rows = objItemData.Select(string.Format("fchrItemCode='{0}' and {1}='{2}'", strItemCode, mapping_ID, strMain_ID));
            }
            if (Rows == null || Rows.Length <= 0)
            {
                message = "商品不存在！";
                return;
            }
            foreach (DataRow rDelete in Rows)
            {
                objItemData.Rows.Remove(rDelete);
            }
            // AcceptChanges commits all pending changes in the table once the rows are gone.
            objItemData.AcceptChanges();
        }
        #endregion

        /// <summary>
        /// Connects the scale to this form. It reopens the port if it is closed, subscribes to
        /// weight changes and sets the net weight to zero with three decimal places. Each call adds
        /// one more subscription and DeactiveDigitalScale removes one, so calls should come in
        /// pairs.
        /// </summary>
        public void ActiveDigitalScale()
        {
            if (digitalScale != null)
            {
                //如果打开串口失败
                if (digitalScale.IsOpen == false)
                {
                    //重新打开串口
                    digitalScale.Open();
                }
                digitalScale.DigitalScaleDataChangeEvent += new NPos.DigitalScale.DigitalScaleDataChangeEventHandler(DigitalScaleDataChangeEvent);
                digitalScale.NetWeight = new decimal(0, 0, 0, false, 3);
                // The calling thread then waits 300 ms.
                Thread.Sleep(300);
            }
        }

        public void DeactiveDigitalScale()
        {
            if (digitalScale != null)
            {
                // Removing a newly created delegate works because delegates for the same method on
                // the same object compare equal.
                digitalScale.DigitalScaleDataChangeEvent -= new NPos.DigitalScale.DigitalScaleDataChangeEventHandler(DigitalScaleDataChangeEvent);
            }
        }

        /// <summary>
        /// Control.Invoke runs InvokeDigitalData on the form's UI thread and waits for it to
        /// finish. The delegate is created on first use and then reused. Any exception is only
        /// logged by its message.
        /// </summary>
        private void DigitalScaleDataChangeEvent(object sender, NPos.DigitalScale.DigitalScaleEventArgs e)
        {
            try
            {
                if (DigitalScaleDataChangeHandler == null)
                    DigitalScaleDataChangeHandler = new DigitalScaleDataChangeDelegate(InvokeDigitalData);
                this.Invoke(DigitalScaleDataChangeHandler, new object[] { e });
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 委托执行：电子秤数据读取，同时赋数量、行变化事件
        /// </summary>
        /// <param name="e"></param>
        private void InvokeDigitalData(NPos.DigitalScale.DigitalScaleEventArgs e)
        {
            // No weight is taken while isGathering is set.
            if (isGathering)
            {
                return;
            }
            //收银端--->设置参数：电子秤读取方式：1商家决定读取 2 我来决定读取 ,如果为收银员决定读取则返回
            if (Tools.GetStringSysPara("DigitalScaleReadMode") == "2")
            {
                return;
            }
            //获取当前行
            ModelItem item = null;
            //如果当前行状态不是new
            if (!ItemData[RowIndex].GUID.ToString().Equals(""))
            {
                // A line with an empty GUID leaves item null, which ends the method below.
                item = ItemData[RowIndex];
            }
            //如若获取为空
            if (item == null)
            {
                return;
            }
            //如若当前行商品条码为空
            if (string.IsNullOrEmpty(item.ItemID))
            {
                return;
            }
            //判断是否是赠品
            if (item.IsSalesPromotion)
            {
                return;
            }
            #region 增加商品是否称重赋值
            string sql;
            DataTable dt;
            // fintSaleType is loaded from the item table only when the row has the column but no
            // value yet. The result is stored in the row, so the lookup happens once per line.
            if (ItemData.Columns.Contains("fintSaleType") && Tools.GetStringColumnValue(item.ItemRow["fintSaleType"]) == "")
            {
                sql = string.Format("select fintSaleType from item where fchritemid='{0}' ", (Tools.GetStringColumnValue(item.ItemRow["fchritemid"]) ?? string.Empty).Replace("'", "''"));
                dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    item.ItemRow["fintSaleType"] = Tools.GetStringColumnValue(dt.Rows[0]["fintSaleType"]);
                }
            }
            //不是称重商品，不需要执行称重数量赋值
            if (ItemData.Columns.Contains("fintSaleType") && Tools.GetStringColumnValue(item.ItemRow["fintSaleType"]) == "1")
            {
                return;
            }
            #endregion
            //当前行已经赋完值
            if (SysPara.GetBoolean("weighAutoChangeRow") && ItemData.Columns.Contains("fbitReadDigitalScale") && Tools.GetStringColumnValue(item.ItemRow["fbitReadDigitalScale"]) == "1")
            {
                return;
            }
            // Only a positive net weight changes the line; zero or negative readings are ignored.
            // The weight is formatted to the quantity precision and parsed back, so with a
            // three-decimal format a net of 1.2504 becomes 1.250, and a return line gets -1.250.
            if (Tools.ConvertToDouble(e.Net) > 0)
            {
                if (item.IsReturn)
                {
                    item.ItemRow["flotQuantity"] = Tools.GetDblColumnValue((0 - Tools.ConvertToDouble(e.Net)).ToString(SysPara.FormatQuantity()));
                    if (uc3 != null)
                    {
                        uc3.ControlValue = Tools.GetDblColumnValue((0 - Tools.ConvertToDouble(e.Net)).ToString(SysPara.FormatQuantity())).ToString(SysPara.FormatQuantity());
                    }
                }
                else
                {
                    item.ItemRow["flotQuantity"] = Tools.GetDblColumnValue(Tools.ConvertToDouble(e.Net).ToString(SysPara.FormatQuantity()));
                    if (uc3 != null)
                    {
                        uc3.ControlValue = Tools.GetDblColumnValue(Tools.ConvertToDouble(e.Net).ToString(SysPara.FormatQuantity())).ToString(SysPara.FormatQuantity());
                    }
                }
                // With weighAutoChangeRow on, the line is marked as read, so later readings skip
                // it at the check above.
                if (SysPara.GetBoolean("weighAutoChangeRow") && ItemData.Columns.Contains("fbitReadDigitalScale"))
                {
                    item.ItemRow["fbitReadDigitalScale"] = "1";
                }
                // The line is recomputed as the quantity key does: amount is quantity times the
                // discounted unit price (1.250 x 8.00 = 10.00), then the discounts and rounding.
                new ModifyQuantity().ModifyQuantityDirectly(ref item, ref objMdlDisInfo, item.Quantity, item.Quantity);
                // Totals, the mode highlight and both displays are refreshed after the line
                // changes.
                SetStateDiplayTotal();
                ShowDisplay(0);
                //焦点定在最后一行上
                myGridView.Rows[myGridView.Rows.Count - 1].Selected = true;
                myGridView.CurrentRowIndex = myGridView.Rows.Count - 1;
                if (myGridView.CurrentRowIndex > 0)
                {
                    for (int i = 0; i < myGridView.Columns.Count; i++)
                    {
                        if (myGridView.Columns[i].Visible)
                        {
                            myGridView.CurrentCell = myGridView[i, myGridView.Rows.Count - 1];
                            break;
                        }
                    }
                }
                refItem.Focus();
            }
        }
    
        /// <summary>
        /// Lets other code apply the form's item discount using its current discount info and
        /// discount object. The item is passed by ref, so it may come back replaced.
        /// </summary>
        public bool DiscountForOutside(ref ModelItem modelItem)
        {
            return DisItemOperation(ref modelItem, ref objMdlDisInfo, objIDiscount);
        }

        private void uNumbericText1_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Arguments "1" and "2" both report progress 102, and other values report nothing. The
        /// argument is read with ToString, so a null argument throws. The number only has to match
        /// the check in backgroundWorker2_ProgressChanged.
        /// </summary>
        private void backgroundWorker2_DoWork(object sender, DoWorkEventArgs e)
        {
            if (e.Argument.ToString() == "1")
            {
                backgroundWorker2.ReportProgress(102);
            }

            if (e.Argument.ToString() == "2")
            {
                backgroundWorker2.ReportProgress(102);
            }
        }

        private void backgroundWorker2_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // Runs on the UI thread: clears the item input and puts the cursor back in the field
            // for the next entry.
            if (e.ProgressPercentage == 102)
            {
                this.refItem.Clear();
                SetRefItemFocus();
            }
        }

        private void ucRetailInfo_Paint(object sender, PaintEventArgs e)
        {

        }
    }
}
