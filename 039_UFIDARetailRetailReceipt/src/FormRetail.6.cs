/*
 * Builds the sale form's function buttons from the XML layout under "Root/单据功能描述区", keeping only
 * nodes whose IsDisplay is true and whose Condition passes, and routes each by its Type attribute
 * to a container: the settle panel, the upper and lower left strips, the quantity area, the header
 * and VIP panels, or the paged strip btn_down. Only Type "" and "4" buttons are paged; iCurIndex,
 * iCurPageIndex and the page counts are fields, so the position survives between calls and
 * btn_down can be rebuilt at another page. isFirstAdd lets the fixed containers be filled on the
 * first call only. The remaining handlers manage the quantity box: selection, touch keyboard
 * placement and arrow keys that move the grid row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Report;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.WebServiceAgent;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DBResource;
using System.Drawing.Imaging;


namespace UFIDA.Retail.RetailReceipt
{
	public partial class FormRetail : Form, ICheckableForm, IDataWindow
	{
		public void InitShortCutList()
		{
			// Integer division gives how many buttons fit on one row, e.g. width 800, iMargin 4,
			// iShortCutWidth 76 gives (800-4)/80 = 9.
			iMaxCountALine = (btn_down.Width - iMargin) / (iShortCutWidth + iMargin);
			int iCountSaleFunc = 0;
			int iBtnArea = btn_down.Height;
   
			// SelectSingleNode returns null when the path is absent, so the layout document must
			// contain this node or ChildNodes throws.
			XmlNodeList xmlNodeLst = xmlDoc.SelectSingleNode("Root/单据功能描述区").ChildNodes;
			// On later calls the list and btn_down are emptied so a rebuilt page does not add to
			// the old buttons; the other containers are not cleared because they are only filled
			// while isFirstAdd is true.
			if (shortCutList == null)
			{
				shortCutList = new List<XmlNode>();
			}
			else
			{
				shortCutList.Clear();
				btn_down.Controls.Clear();
			}
			#region 加载按钮
			for (int i = 0; i < xmlNodeLst.Count; i++)
			{
				// Every node must carry IsDisplay and Type attributes; a missing one gives a null
				// attribute and .Value throws.
				bool IsDisplay = Tools.GetBoolColumnValue(xmlNodeLst[i].Attributes["IsDisplay"].Value);
				string Type = Tools.GetStringColumnValue(xmlNodeLst[i].Attributes["Type"].Value);
				bool Condition=CommonOperator.Condition(xmlNodeLst[i], true);
				if (IsDisplay)
				{
					if (Condition)
					{
						// A detached copy is stored, so the list is independent of the node inside
						// xmlDoc.
						shortCutList.Add((XmlNode)xmlNodeLst[i].Clone());
						// Only Type "" and "4" buttons go into the paged strip, so only they count
						// toward the page calculation.
						if (Type.Equals("") || Type.Equals("4"))
						{
							iCountSaleFunc++;   //有些按钮要显示在界面右下角，统计需要多少个
						}

					}
				}
			}
			#endregion
           
			#region 取出促销按钮及销售菜单按钮属性
			XmlNode nodePromotion = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='SalesPromotion']");
			// The SalesPromotion node must exist with an IsDisplay attribute, otherwise this
			// throws.
			IsShowSalesPromotion = Tools.GetBoolColumnValue(nodePromotion.Attributes["IsDisplay"].Value);
			#endregion
			// If every paged button fits on one row there is one page; otherwise slots are
			// reserved for PgUp/PgDn. Example: 20 buttons, 9 per row gives (20-9+1)/(9-2)+1 = 2,
			// then (20+1)%(9-1) = 5 is not zero, so iMaxPages becomes 3.
			if (iCountSaleFunc <= iMaxCountALine)
			{
				iMaxPages = 1;
			}
			else
			{
				iMaxPages = (iCountSaleFunc - iMaxCountALine + 1) / (iMaxCountALine - 2) + 1;
				if ((iCountSaleFunc + 1) % (iMaxCountALine - 1) != 0)
				{
					iMaxPages++;
				}
			}
			// The first page of several reserves one slot for PgDn, later pages reserve two for
			// PgUp and PgDn, and a single page uses the whole row.
			if (iCurPageIndex == 0)
			{
				if (iMaxPages == 1)
				{
					iMaxItemOnePage = iMaxCountALine;
				}
				else
				{
					iMaxItemOnePage = iMaxCountALine - 1;
				}
			}
			else
			{
				iMaxItemOnePage = iMaxCountALine - 2;
			} 
			UControlShortCutNew button = new UControlShortCutNew();
			UControlShortCutNew btn;
			// PgUp is added before the loop, so on pages after the first it comes ahead of that
			// page's items in btn_down.
			if (iMaxPages > 1 && iCurPageIndex > 0)
			{
				btn = new UControlShortCutNew();
				btn.TabStop = false;
				RetailTools.SetBtnColor(ref btn, Color.FromArgb(93, 201, 236), Color.FromArgb(93, 201, 236), Color.FromArgb(233, 248, 251),
											  Color.FromArgb(94, 94, 94), Color.FromArgb(200, 199, 204), Color.FromArgb(238, 243, 250),
											  Color.FromArgb(172, 187, 210));
				btn.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0318;
				btn.Margin = new Padding(2, 2, 2, 2);
				btn.KeyText = "PgUp";
				btn.ToolTips = "PgUp";
				RetailTools.SetBtnFontAndSize(btn);
				btn.Click += new EventHandler(btnUp_Click);
				btn_down.Controls.Add(btn);
			}
			// iTemp starts at the number of paged buttons already shown on earlier pages; each
			// Type ""/"4" node decrements it until it reaches zero, and only then are buttons
			// placed, e.g. iCurIndex 8 skips the first eight.
			int iBeginIndex = iCurIndex;
			// The previous page's count is saved before the counter is reset for the page now
			// being built.
			iPrvPageItemCount = iCurPageItemCount;
			iCurPageItemCount = 0;
			int iTemp = iBeginIndex;
			// Header and VIP buttons are placed from the last column leftward, each placement
			// moving one column left.
			int iHeadIndex = headInfoPanel.ColumnCount - 1;
			int iVipIndex = VIPPanel.ColumnCount - 1;
			int j = 0;//记录当前已经绑定了几个销售菜单按钮
			for (int i = 0; i < shortCutList.Count; i++)
			{
				button = new UControlShortCutNew();
				button.TabStop = false;
				XmlNode temp = shortCutList[i];
				if (temp == null)
					continue;
				button.ButtonMargin = iMargin;
				button.InitShortCut(temp);//初始化按钮快捷键，名称，类型等
				string text = temp.Attributes["Text"].Value;
				string imageString = temp.Attributes["image"].Value;
				// Buttons marked IsSpace get no click handler.
				if (!button.IsSpace)
				{
					button.Click += new EventHandler(myShortCut_Click);
				}

				string ShortCutKey = temp.Attributes["KeyText"].Value;
				string Type = temp.Attributes["Type"].Value;
				button.Text = text;
				button.Name = temp.Attributes["Name"].Value;
              
				// The Save button is created only on the first call and fills panel1; its text
				// depends on whether ReceiveMethod is "1", while both branches use the same
				// colours.
				if (button.Name.Equals("Save")&&isFirstAdd)
				{
					button.Font = new System.Drawing.Font("微软雅黑", 20F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));

					if ( string.Equals(SysPara.GetString("ReceiveMethod"),"1") )
					{
						button.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0319;
						RetailTools.SetBtnColor(ref button, Color.White, Color.FromArgb(255, 124, 124),Color.FromArgb(255, 124, 124),
								Color.White, Color.FromArgb(255, 124, 124), Color.FromArgb(255, 124, 124),Color.FromArgb(172, 187, 210));
					}
					else
					{
						button.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0320;
						RetailTools.SetBtnColor(ref button, Color.White, Color.FromArgb(255, 124, 124),Color.FromArgb(255, 124, 124),
								Color.White, Color.FromArgb(255, 124, 124), Color.FromArgb(255, 124, 124),Color.FromArgb(172, 187, 210));
					}
					button.BackgroundImageLayout = ImageLayout.Stretch;
					button.TextImagePadding = 22;
					// Without a touch panel the button shows a title of three commas followed by
					// the shortcut key, with a smaller text offset.
					if (!SysPara.GetBoolean("IsTouchPanel"))
					{
                        button.TextImagePadding = 15;//设置button文字的偏移
						button.Title = ",,," + ShortCutKey;
						
                        button.TitleFont = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
					}
					button.Dock = DockStyle.Fill;//设置结算按钮充满整个容器
					button.IsRoundCorner = true;
                    button.BackColor = Color.FromArgb(255, 124, 124);
					panel1.Controls.Add(button);
				}
				else if (Type.Equals("1") && isFirstAdd)//上排功能
				{
					button.Font = new System.Drawing.Font("微软雅黑", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
					 
					RetailTools.SetBtnColorNew(ref button, Color.Black, Color.FromArgb(216, 229, 242),Color.FromArgb(216, 229, 242),Color.FromArgb(95, 189, 234), Color.FromArgb(242, 247, 253),Color.FromArgb(242, 247, 253),Color.FromArgb(172, 187, 210));
					button.Margin = new Padding(0);
					button.ToolTips = ShortCutKey;
					button.MouseDown += new MouseEventHandler(Left_myShortCut_MouseDown);
					button.MouseUp += new MouseEventHandler(Left_myShortCut_MouseUp);
					button.Size = new Size(62, 30);
					// Images are halved and the height cut to 90% unless the working area is
					// taller than 600 and either narrower than 1024 or taller than 800. Example:
					// 1024x768 fails both inner tests, so it shrinks; 1920x1040 is taller than
					// 800, so it keeps full size.
					if (!(Screen.PrimaryScreen.WorkingArea.Height > 600 && (Screen.PrimaryScreen.WorkingArea.Width < 1024 || Screen.PrimaryScreen.WorkingArea.Height > 800))) //设置按钮图片显示大小
					{
						if (button.Image != null)
						{
							int n_width = button.Image.Width;
							int n_height = button.Image.Height;
							// Halving example: a 48x48 image becomes 24x24, and the 30-pixel
							// button height becomes 27.
							Bitmap btnImage = new Bitmap(button.Image, (int)(n_width * 0.5), (int)(n_height * 0.5));
							button.Image = btnImage;
						}
						button.Size = new Size(button.Width, (int)(button.Height * 0.9));
					}
					leftUp.Controls.Add(button);
					this.paintButtonLine();
				}
				else if (Type.Equals("2") && isFirstAdd)//上排功能
				{
					button.Font = new System.Drawing.Font("微软雅黑", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
					
					RetailTools.SetBtnColorNew(ref button, Color.Black, Color.FromArgb(216, 229, 242), Color.FromArgb(216, 229, 242),Color.FromArgb(95, 189, 234), Color.FromArgb(242, 247, 253),Color.FromArgb(242, 247, 253),Color.FromArgb(172, 187, 210));
					button.Margin = new Padding(0);
					// Unlike Type "1", these upper buttons are tagged with the group name
					// "SaleGroup".
					button.GroupName = "SaleGroup";
					button.ToolTips = ShortCutKey;
					button.MouseDown += new MouseEventHandler(Left_myShortCut_MouseDown);
					button.MouseUp += new MouseEventHandler(Left_myShortCut_MouseUp);
					button.Size = new Size(62, 30);
					if (!(Screen.PrimaryScreen.WorkingArea.Height > 600 && (Screen.PrimaryScreen.WorkingArea.Width < 1024 || Screen.PrimaryScreen.WorkingArea.Height > 800))) //设置按钮图片显示大小
					{
						Image imageTemp = null;
						if (button.Image != null)
						{
							int n_width = button.Image.Width;
							int n_height = button.Image.Height;
							imageTemp = new Bitmap(button.Image, (int)(n_width * 0.5), (int)(n_height * 0.5));
							button.Image = imageTemp;
						}
						button.Size = new Size(button.Width, (int)(button.Height * 0.9));
						if (button.BackgroundImage != null)
						{
							int n_width = button.BackgroundImage.Width;
							int n_height = button.BackgroundImage.Height;
							// Background images keep their width but get 60% of their height, so
							// they match the shorter button.
							imageTemp = new Bitmap(button.BackgroundImage, n_width, (int)(n_height * 0.6));
							button.BackgroundImage = null;
							button.BackgroundImage = imageTemp;
						}
						if (button.MouseDownBackgroundImage != null)
						{
							int n_width = button.MouseDownBackgroundImage.Width;
							int n_height = button.MouseDownBackgroundImage.Height;
							imageTemp = new Bitmap(button.MouseDownBackgroundImage, n_width, (int)(n_height * 0.6));
							button.MouseDownBackgroundImage = null;
							button.MouseDownBackgroundImage = imageTemp;
						}
					}
					leftUp.Controls.Add(button);
					this.paintButtonLine();
				}
				else if (Type.Equals("3") && isFirstAdd)//下排功能
				{
					// The KeyBoard button is 50 pixels high; the other lower buttons are 30.
					if (button.Name.Equals("KeyBoard"))
					{
						button.Size = new Size(62, 50);
					}
					else
					{
						button.Size = new Size(62, 30);
					}
					button.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
					
					RetailTools.SetBtnColorNew(ref button, Color.Black, Color.FromArgb(216, 229, 242), Color.FromArgb(216, 229, 242),Color.FromArgb(95, 189, 234), Color.FromArgb(242, 247, 253),Color.FromArgb(242, 247, 253),Color.FromArgb(172, 187, 210));
					button.Margin = new Padding(0);
					button.ToolTips = ShortCutKey;
					button.MouseDown += new MouseEventHandler(Left_myShortCut_MouseDown);
					button.MouseUp += new MouseEventHandler(Left_myShortCut_MouseUp);
					if (!(Screen.PrimaryScreen.WorkingArea.Height > 600 && (Screen.PrimaryScreen.WorkingArea.Width < 1024 || Screen.PrimaryScreen.WorkingArea.Height > 800))) //设置按钮图片显示大小
					{
						Image imageTemp = null;
						if (button.Image != null)
						{
							int n_width = button.Image.Width;
							int n_height = button.Image.Height;
							imageTemp = new Bitmap(button.Image, (int)(n_width * 0.5), (int)(n_height * 0.5));
							button.Image = null;
							button.Image = imageTemp;
						}
						button.Size = new Size(button.Width, (int)(button.Height * 0.9));
						if (button.BackgroundImage != null)
						{
							int n_width = button.BackgroundImage.Width;
							int n_height = button.BackgroundImage.Height;
							imageTemp = new Bitmap(button.BackgroundImage, n_width, (int)(n_height * 0.6));
							button.BackgroundImage = null;
							button.BackgroundImage = imageTemp;
						}
						if (button.MouseDownBackgroundImage != null)
						{
							int n_width = button.MouseDownBackgroundImage.Width;
							int n_height = button.MouseDownBackgroundImage.Height;
							imageTemp = new Bitmap(button.MouseDownBackgroundImage, n_width, (int)(n_height * 0.6));
							button.MouseDownBackgroundImage = null;
							button.MouseDownBackgroundImage = imageTemp;
						}
					}
					leftDown.Controls.Add(button);

					//加载分隔线
					System.Windows.Forms.PictureBox line = new PictureBox();
					line.BackColor = Color.FromArgb(172, 187, 210);
					line.Size = new Size(65, 1);
					leftDown.Controls.Add(line);
					
				}
				else if (Type.Equals("4"))//左边销售功能
				{
                    // Type "4" is handled on every call, not just the first, because the paged
                    // strip is rebuilt per page; nodes are skipped while iTemp is above zero.
                    if (iTemp != 0)
                    {
                        iTemp--;
                    }
                    else
                    {
						RetailTools.SetBtnColor(ref button, Color.White, Color.FromArgb(0, 157, 226),Color.FromArgb(0,157 , 226),
										  Color.White, Color.FromArgb(93, 201, 236), Color.FromArgb(93, 201, 236),
										  Color.FromArgb(172, 187, 210));
						button.ToolTips = ShortCutKey;
						button.Margin = new Padding(2, 2, 2, 2);
						RetailTools.SetUTouchPanelFont(button);
						RetailTools.SetBtnFontAndSize(button);
						// Once the page holds iMaxItemOnePage buttons, later nodes are dropped and
						// iCurIndex stops growing, so the next page begins right after the last
						// button shown.
						if(j + 1 <= this.iMaxItemOnePage)
						{
                            btn_down.Controls.Add(button);
							j++;
							iCurIndex++;
							iCurPageItemCount++;
						}
						
					}
				}
				else if (Type.Equals("5") && isFirstAdd)//计算器功能
				{
					RetailTools.SetBtnFontAndSize(button);
					// Without a touch panel the AddQuantityOne and SubtractQuantityOne buttons are
					// skipped entirely; other Type "5" buttons get fonts and a tooltip but are not
					// added to a container in this method.
					if (SysPara.GetBoolean("IsTouchPanel") || (button.Name != "AddQuantityOne" && button.Name != "SubtractQuantityOne"))
					{
						RetailTools.SetUTouchPanelFont(button);
						if (button.Name == "AddQuantityOne" || button.Name == "SubtractQuantityOne")
						{//由于画的图已经有背景色了，所以这里除去背景色
							RetailTools.SetBtnColor(ref button, Color.FromArgb(94, 94, 94), Color.White, Color.White,
							  Color.FromArgb(94, 94, 94), Color.White, Color.White, Color.FromArgb(172, 187, 210));
							button.Size = new Size(30,30);
							button.Font = new Font("黑体", 22F, FontStyle.Bold, GraphicsUnit.Point,134);
							button.Margin = new Padding(0, 6, 0, 2);
							GridDirectionPanel.Controls.Add(button);//增减数量
						}

						button.ToolTips = ShortCutKey;
						if (button.Name == "AddQuantityOne")
						{
							// The quantity box is created once and reused; its handlers are
							// attached here, which happens only on the first call because of
							// isFirstAdd.
							if (uc3 == null)
							{
								uc3 = new UNumbericText(true);
							}
							uc3.Name = "ucQuantityInput";
							uc3.Width = 110;
							uc3.Height = 28;
							uc3.Format = SysPara.FormatQuantity();
							
							uc3.Caption = "数量";
							uc3.Text = "";
							uc3.Margin = new Padding(0, 6, 2, 7);
							uc3.TextChanged += new CustomEventHandler(uc3_TextChanged);
							uc3.TextBox.TextBox.GotFocus += new EventHandler(TextBox_GotFocus);
							uc3.TextBox.TextBox.KeyDown += new KeyEventHandler(TextBox_KeyDown);
							uc3.TextBox.LostFocus += new EventHandler(TextBox_LostFocus);
							uc3.TextBox.TextBox.Click += new EventHandler(TextBox_Click);
							GridDirectionPanel.Controls.Add(uc3);//增减数量
						}
					}
				}
                
				else if (Type.Equals("6") && isFirstAdd)//表身备注
				{
					// GetVipPoints is shown only when UEServer and VipPointOnLine are both on, and
					// UYLGiftToken only when UEServer and IsGiftToken are both on; otherwise the
					// button is left out.
					if ((button.Name.Equals("GetVipPoints") && !(Tools.GetBoolSysPara("UEServer") && SysPara.GetBoolean("VipPointOnLine"))) || (button.Name.Equals("UYLGiftToken") && !(Tools.GetBoolSysPara("UEServer") && SysPara.GetBoolean("IsGiftToken"))))
					{
						//取积分/获取点数  
					}
					else
					{
						RetailTools.SetBtnColor(ref button, Color.White, Color.FromArgb(0,157,226), Color.FromArgb(0, 157, 226),
									  Color.White, Color.FromArgb(93, 201, 236), Color.FromArgb(93, 201, 236), Color.FromArgb(172, 187, 210));
						button.Margin = new Padding(1, 0, 1, 2);
						button.ToolTips = ShortCutKey;
						button.AutoSize = false;
						button.BackgroundImageLayout = ImageLayout.Stretch;
						button.BringToFront();
						button.Size = new Size(62, 31);
						button.Font = new System.Drawing.Font("微软雅黑", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
						// The button goes into row 0 at the current column, then the column index
						// moves one to the left.
						headInfoPanel.Controls.Add(button, iHeadIndex, 0);
						iHeadIndex--;
					}
				}
				else if (Type.Equals("7") && isFirstAdd)//VIP
				{
					RetailTools.SetBtnColor(ref button, Color.White, Color.FromArgb(0,157,226), Color.FromArgb(0, 157 ,226),
										  Color.White, Color.FromArgb(93, 201, 236), Color.FromArgb(93, 201, 236), Color.FromArgb(172, 187, 210));
					button.Margin = new Padding(1, 0, 1, 2);
					button.ToolTips = ShortCutKey;
					button.AutoSize = false;
					button.BackgroundImageLayout = ImageLayout.Stretch;
					button.BringToFront();
					button.Size = new Size(62, 31);
					button.Font = new System.Drawing.Font("微软雅黑", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
					VIPPanel.Controls.Add(button, iVipIndex, 0);
					iVipIndex--;
				}
				else if (Type.Equals(""))//扩展菜单
				{
					// Extension menu buttons share the paging rules and counters of Type "4", so
					// both kinds are skipped and counted in one sequence.
					if (iTemp != 0)
					{
						iTemp--;
					}
					else
					{
						RetailTools.SetBtnColor(ref button, Color.White, Color.FromArgb(0, 157, 226),Color.FromArgb(0,157 , 226),
										  Color.White, Color.FromArgb(93, 201, 236), Color.FromArgb(93, 201, 236),
										  Color.FromArgb(172, 187, 210));
						button.ToolTips = ShortCutKey;
						RetailTools.SetBtnFontAndSize(button);
						RetailTools.SetUTouchPanelFont(button);
						button.Margin = new Padding(2, 2, 2, 2);
						if (j + 1 <= iMaxItemOnePage)
						{
							btn_down.Controls.Add(button);
							j++;
							iCurIndex++;
							iCurPageItemCount++;
						}
					}
				}
			   
			}
			 
			// PgDn appears on every page except the last when there are several pages.
			if (iMaxPages > 1 && iCurPageIndex < iMaxPages - 1)
			{
				btn = new UControlShortCutNew();
				btn.TabStop = false;
				btn.KeyText = "PgDn";
				btn.ToolTips = "PgDn";
				RetailTools.SetBtnColor(ref btn, Color.FromArgb(93, 201, 236), Color.FromArgb(93, 201, 236), Color.FromArgb(233, 248, 251),
											 Color.FromArgb(94, 94, 94), Color.FromArgb(200, 199, 204), Color.FromArgb(238, 243, 250),
											 Color.FromArgb(172, 187, 210));
				RetailTools.SetBtnFontAndSize(btn);
				btn.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0322;
				btn.Margin = new Padding(2, 2, 2, 2);
				btn.Click += new EventHandler(btnDown_Click);
				btn_down.Controls.Add(btn);
			}
			// Clearing the flag means later calls rebuild only the paged strip.
			this.isFirstAdd = false;
			// Reorders the quantity controls to plus, input box, minus, whatever order the XML
			// gave.
			foreach(Control tempControl in GridDirectionPanel.Controls)
			{
				if (tempControl.Name == "AddQuantityOne") GridDirectionPanel.Controls.SetChildIndex(tempControl, 0);
				if (tempControl.Name == "ucQuantityInput") GridDirectionPanel.Controls.SetChildIndex(tempControl, 1);
				if (tempControl.Name == "SubtractQuantityOne") GridDirectionPanel.Controls.SetChildIndex(tempControl, 2);
			}
		}

		private void TextBox_Click(object sender, EventArgs e)
		{
			// The quantity box exists only after AddQuantityOne was built; before that a click
			// does nothing.
			if (uc3 != null)
			{
				if (SysPara.GetBoolean("IsTouchPanel") && UFIDA.Retail.Common.Tools.GetBoolSysPara("AutoJumpNextLine"))
				{
					Point ucQuantity = GridDirectionPanel.PointToScreen(this.uc3.Location);
					// X is the item picker's left edge minus the keyboard width, so the keyboard
					// ends where ItemSelect starts; Y is the box top minus the keyboard height
					// minus 5, so it sits just above the box.
					KeyboardControl.OpenKeyboard(this.groupItemPicker.PointToScreen(ItemSelect.Location).X - KeyboardControl.GetKeyboardWidth(InputMode.Numeric), ucQuantity.Y - KeyboardControl.GetKeyboardHeight(InputMode.Numeric) - 5, true, InputMode.Numeric, true);
					KeyboardControl.ShowTitle();
				}
				// Selecting all text lets the next keystroke replace the whole quantity.
				this.uc3.TextBox.TextBox.Focus();
				this.uc3.TextBox.TextBox.SelectAll();
                // An empty GUID on the current row means it holds no item, so the last non-empty
                // row is selected instead.
                if (ItemData[RowIndex].GUID.ToString() == "")
                {
                    this.myGridView.SelectLastNotEmptyRow();
                }
			}
		}

		private void TextBox_LostFocus(object sender, EventArgs e)
		{
			// The on-screen keyboard is used only on touch panels, so only there is it hidden.
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				KeyboardControl.Hide();
			}
		}

		private void TextBox_KeyDown(object sender, KeyEventArgs e)
		{
			// Up/Down briefly move focus to the grid and replay the arrow key there, so the
			// current row changes while the quantity box keeps focus afterward.
			if (e.KeyCode == Keys.Down || e.KeyCode == Keys.Up)
			{
				myGridView.Focus();
				// DoEvents lets the focus change complete before SendKeys, and the second call
				// lets the grid handle the key before focus returns.
				Application.DoEvents();
				if (e.KeyCode == Keys.Down)
				{
					SendKeys.Send("{DOWN}");
				}
				else
				{
					SendKeys.Send("{UP}");
				}
				Application.DoEvents();
				this.uc3.TextBox.TextBox.Focus();
				this.uc3.TextBox.TextBox.SelectAll();
			}
			// Enter moves focus on to refItem.
			if (e.KeyCode == Keys.Return)
			{
				this.refItem.Focus();
			}
		}

		private void uc3_TextEnter(object sender, gerenalEventAgrs e)
		{
			// Same placement as a click, except that whether the keyboard pops up follows
			// IspopVirtkeyboard.
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				Point ucQuantity = GridDirectionPanel.PointToScreen(this.uc3.Location);
				KeyboardControl.OpenKeyboard(this.groupItemPicker.PointToScreen(ItemSelect.Location).X - KeyboardControl.GetKeyboardWidth(InputMode.Numeric), ucQuantity.Y - KeyboardControl.GetKeyboardHeight(InputMode.Numeric) - 5, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
				KeyboardControl.ShowTitle();
			}
		}

		private void TextBox_GotFocus(object sender, EventArgs e)
		{
			// Selecting all on focus lets typing overwrite the previous quantity.
			uc3.TextBox.TextBox.SelectAll();
		}

	}
}
