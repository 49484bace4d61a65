/*
 * Holds the gift-token and return-check members of the partial ItemData retail detail table. Gift
 * tokens are kept in two hashtables, split by whether they add money. Lookups, quantity checks and
 * row updates all read from those tables. DeleteGiftToken(ModelItem) loads a token's scope into
 * RefControl and stores the token ID in its Tag; ItemGiftTokenUpdate later reads that Tag to apply
 * the token to an item row. Every prompt goes through the static MessageBox overloads, which read
 * their text from the shared xmlRetailMessage element.
 */
using System;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// 零售明细
	/// </summary>
	public partial class ItemData : DataTable
    {
		/// <summary>
		/// 读取赠券类
		/// </summary>
		/// <param name="GiftTokenID">赠券ID</param>
		/// <returns>赠券类</returns>
		public ModelGiftToken ReadGiftToken(string GiftTokenID)
		{
			ModelGiftToken modelGiftToken;
			// The add-money table is searched first, so when an ID is in both tables the add-money
			// entry is the one returned.
			foreach (string strKey in hashGiftTokenAddMoney.Keys)
			{
				if (strKey.Equals(GiftTokenID))
				{
					modelGiftToken = (ModelGiftToken)hashGiftTokenAddMoney[GiftTokenID];
					return modelGiftToken;
				}
			}

			foreach (string strKey in hashGiftTokenNoMoney.Keys)
			{
				if (strKey.Equals(GiftTokenID))
				{
					modelGiftToken = (ModelGiftToken)hashGiftTokenNoMoney[GiftTokenID];
					return modelGiftToken;
				}
			}
			// An unknown ID yields a fresh ModelGiftToken rather than null; GiftTokenFree treats
			// an empty GiftTokenID on the result as "no such token".
			modelGiftToken = new ModelGiftToken();
			return modelGiftToken;
		}

		/// <summary>
		/// 删除数据中所有赠券信息
		/// </summary>
		public void DeleteGiftToken()
		{
			// Replaces both tables rather than clearing them, so any reference obtained earlier
			// keeps the old entries.
			hashGiftTokenAddMoney = new Hashtable();
			hashGiftTokenNoMoney = new Hashtable();
		}

		/// <summary>
		/// 按数量判断赠券数前的赠券数据
		/// </summary>
		/// <param name="objModelItem"></param>
		public void DeleteGiftToken(ModelItem objModelItem)
		{
			var modelGiftToken = new ModelGiftToken();
			modelGiftToken = ReadGiftToken(objModelItem.LargessID);
			// A negative count is stored before the token is handed to UpdateGiftToken; for
			// example, a quantity of 2 gives GiftTokenCount -2.
			modelGiftToken.GiftTokenCount = 0 - objModelItem.Quantity;
			UpdateGiftToken = modelGiftToken;

			var xmlDocTemp = new XmlDocument();
			RefControl.RefName = "";
			RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0024;
			RefControl.MultiSelect = 0;
			xmlDocTemp.LoadXml("<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value='' /></Data>");
			// The token's area SQL becomes the ParentCondition of the reference template, which
			// limits what RefControl offers.
			xmlDocTemp.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value = modelGiftToken.GiftTokenAreaSQL;
			RefControl.InitControl(xmlDocTemp.DocumentElement);
			ItemRangeSQL = modelGiftToken.GiftTokenAreaSQL;
			RefControl.ShowIcon = true;
			RefControl.ShowBtnClear = false;
			// ItemGiftTokenUpdate reads this Tag later, so it must be set before that method runs.
			RefControl.Tag = modelGiftToken.GiftTokenID;
			RefControl.Focus();
		}

		/// <summary>
		/// 根据一个赠券的ID计算该赠券的使用量
		/// </summary>
		/// <param name="GiftTokenID">赠券ID</param>
		/// <returns>赠券使用量</returns>
		public double GiftTokenQuantityTotal(string GiftTokenID)
		{
			double subTot = 0;
			ModelItem modelItem = new ModelItem();
			// Starts at Count, which is Rows.Count - 1, so the highest row index is included.
			for (int i = Count; i >= 0; i--)
			{
				modelItem = this[i];
				if (modelItem.LargessID.Equals(GiftTokenID))
				{
					subTot = subTot + modelItem.Quantity;
				}
			}
			return subTot;
		}

		/// <summary>
		/// 判断当前参加促销单品是否与保存明细中的商品有冲突
		/// </summary>
		/// <param name="GiftTokenID">赠券ID</param>
		/// <returns>没有冲突返回true</returns>
		public bool GiftTokenFree(string GiftTokenID)
		{
			// An empty ID, or an ID with no stored token, counts as having no conflict.
			if(GiftTokenID.Equals(""))
			{
				return true;
			}
			var modelGiftToken = new ModelGiftToken();
			modelGiftToken = ReadGiftToken(GiftTokenID);
			if(modelGiftToken.GiftTokenID.Equals(""))
			{
				return true;
			}
			DataTable dtJoinLargessItem = Copy();
			DataView dvJoinLargessItem = dtJoinLargessItem.DefaultView;
			// Keeps only the rows that joined this token, sorted by GUID, on a copy so the live
			// table is not filtered.
			dvJoinLargessItem.RowFilter = string.Format("fchrLargessID='{0}'", GiftTokenID);
			dvJoinLargessItem.Sort = "GUID";
			dtJoinLargessItem = dvJoinLargessItem.ToTable().Copy();

			int i;
			for (i = 0; i < dtJoinLargessItem.Rows.Count; i++)
			{
				// The two resource markers are removed from item names on the copy so
				// GiftTokenFreeAreaSQL is matched against the plain names.
				dtJoinLargessItem.Rows[i]["fchrItemName"] = dtJoinLargessItem.Rows[i]["fchrItemName"].ToString().Replace(UFIDA_Retail_Discount.RES_STR_INFO_0056, "").Replace(UFIDA_Retail_Discount.RES_STR_INFO_0057, "");
			}

			dvJoinLargessItem = dtJoinLargessItem.DefaultView;
			dvJoinLargessItem.RowFilter = modelGiftToken.GiftTokenFreeAreaSQL;
			dvJoinLargessItem.Sort = "GUID";
			DataTable dtFreeLargessItem = dvJoinLargessItem.ToTable().Copy();


			var strMessage = "";
			var blReturn = true;

			int k;
            var itemCount = dtJoinLargessItem.Rows.Count;
            // Equal row counts mean every joined row passed the free-area filter, so no scan is
            // needed.
            if (!itemCount.Equals(dtFreeLargessItem.Rows.Count))
			{
				for ( i = 0; i < dtJoinLargessItem.Rows.Count; i++)
				{
                    // Each joined row is looked up by GUID among the free rows. The row number is
                    // appended only after the last free row has been checked without a match. For
                    // example, joined A, B, C against free A, C reports only B's row number.
                    for ( k = 0; k < dtFreeLargessItem.Rows.Count; k++)
					{
						if (dtJoinLargessItem.Rows[i]["GUID"].ToString().Equals(dtFreeLargessItem.Rows[k]["GUID"].ToString()))
						{
							break;
						}
						if (k.Equals(dtFreeLargessItem.Rows.Count - 1))
						{
							strMessage = strMessage + (GetRowNum(dtJoinLargessItem.Rows[i]["GUID"].ToString()) + 1) + "、";
						}
					}
					// With no free rows the inner loop never runs, so every joined row is reported
					// here.
					if(dtFreeLargessItem.Rows.Count.Equals(0))
					{
						strMessage = strMessage + (GetRowNum(dtJoinLargessItem.Rows[i]["GUID"].ToString()) + 1) + "、";
					}
				}
				strMessage = strMessage.TrimEnd("、".ToCharArray());
				if (!strMessage.Equals("") && !strMessage.Equals("-1"))
				{
					// The list holds 1-based row numbers from GetRowNum + 1, so subtracting 1
					// gives the index of the first conflicting row to select.
					SelecteGuidRow(Convert.ToInt32(strMessage.Split("、".ToCharArray())[0]) - 1);
					var strReplace0 = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0020, modelGiftToken.QuomodoName, modelGiftToken.GiftTokenAreaDescription);
					MessageBox("修改商品", "XGSP0013", strReplace0, strMessage);
					blReturn = false;
				}
			}
			return blReturn;
		}

		/// <summary>
		/// 判断赠券数量是否足够,如果不够返回false，否则返回true
		/// </summary>
		/// <returns>true,够了；false,没有了</returns>
		public bool IsGiftTokenQuantity
		{
			get
			{
				ArrayList ListGiftToken = AllGiftTokenID;
				var modelGiftToken = new ModelGiftToken();
				string strGiftTokenID = "";
				string strReplace1 = "";
				var blFlages = true;
				for (int i = 0; i < ListGiftToken.Count; i++)
				{
					strGiftTokenID = ListGiftToken[i].ToString();
					modelGiftToken = ReadGiftToken(strGiftTokenID);
					// Fails when the count exceeds the allowed quantity; for example, count 3
					// against quantity 2 gives 1 > 0. Equal or smaller counts pass. Only the first
					// failing token is reported.
					if (modelGiftToken.GiftTokenCount - modelGiftToken.GiftTokenQuantity > 0)
					{
						strReplace1 = modelGiftToken.GiftTokenQuantity.ToString(SysPara.FormatQuantity());
						strReplace1 = strReplace1 + UFIDA_Retail_Discount.RES_STR_INFO_0021 + modelGiftToken.GiftTokenAreaDescription;
						MessageBox("保存单据", "BCDJ0025", modelGiftToken.BluePrintName, modelGiftToken.QuomodoName, strReplace1);
						blFlages = false;
						break;
					}
				}
				return blFlages;
			}
		}

		/// <summary>
		/// 判断赠券数量是否足够,如果不够返回false，否则返回true
		/// </summary>
		/// <returns></returns>
		public bool IsSceneGiftTokenQuantity
		{
			get
			{
				ArrayList ListGiftToken = AllGiftTokenID;
				var modelGiftToken = new ModelGiftToken();
				string strGiftTokenID = "";
				string strReplace1 = "";
				var blFlages = true;
				for (int i = 0; i < ListGiftToken.Count; i++)
				{
					strGiftTokenID = ListGiftToken[i].ToString();
					modelGiftToken = ReadGiftToken(strGiftTokenID);
					string strReplace = "";
					// Unlike IsGiftTokenQuantity, this check also fails when the count is below
					// the quantity. It uses its own resource texts and a direct warning instead of
					// the XML message table.
					if (modelGiftToken.GiftTokenCount - modelGiftToken.GiftTokenQuantity > 0)
					{
						strReplace1 = modelGiftToken.GiftTokenQuantity.ToString(SysPara.FormatQuantity());
						strReplace1 = strReplace1 + UFIDA_Retail_Discount.RES_STR_INFO_0021 + modelGiftToken.GiftTokenAreaDescription;
						strReplace = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0022, modelGiftToken.BluePrintName, modelGiftToken.QuomodoName, strReplace1);
						RetailMessageBox.ShowWarning(strReplace);
						blFlages = false;
						break;
					}
					if(modelGiftToken.GiftTokenCount - modelGiftToken.GiftTokenQuantity < 0)
					{
						strReplace1 = modelGiftToken.GiftTokenQuantity.ToString(SysPara.FormatQuantity());
						strReplace1 = strReplace1 + UFIDA_Retail_Discount.RES_STR_INFO_0021 + modelGiftToken.GiftTokenAreaDescription;
						strReplace = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0023, modelGiftToken.BluePrintName, modelGiftToken.QuomodoName, strReplace1);
						RetailMessageBox.ShowWarning(strReplace);
						blFlages = false;
                        break;
					}
				}
				return blFlages;
			}
		}

		/// <summary>
		/// 如果是赠券给赠券零售商品明细数据
		/// </summary>
		/// <param name="objModelItem">零售商品数据对象</param>
		/// <returns></returns>
		public bool ItemGiftTokenUpdate(ref ModelItem objModelItem)
		{
			var blReturn = false;
			// Does nothing and returns false unless RefControl.Tag holds a token ID, normally the
			// one set by DeleteGiftToken(ModelItem).
			if (RefControl.Tag != null && !RefControl.Tag.ToString().Equals(""))
			{
				string strGiftTokenID = RefControl.Tag.ToString();
				ModelGiftToken objModelGiftToken = ReadGiftToken(strGiftTokenID);

				if(objModelGiftToken.GiftTokenAddMoney > 0)
				{
					// Sets type 3 when the token adds money and type 4 otherwise, zero included.
					objModelItem.LargessType = 3;
				}
				else
				{
					objModelItem.LargessType = 4;
				}

                if (DiscountData.IsSingleLargessItem(objModelGiftToken.GiftTokenAreaSQL))
                {
                    // For a single-item scope the row takes the remaining allowance, which is
                    // quantity minus count.
                    objModelItem.Quantity = objModelGiftToken.GiftTokenQuantity - objModelGiftToken.GiftTokenCount;
                }

				objModelItem.SalesPromotionPrice = objModelGiftToken.GiftTokenUnitPrice;
				objModelItem.DisUnitPrice =  objModelGiftToken.GiftTokenUnitPrice;
				// For example, quantity 2, quote price 50 and token price 10 give a sale of 20, a
				// receivable of 100, and 80 as both the discount and the promotion money.
				objModelItem.FactSellMoney = objModelItem.Quantity * objModelItem.DisUnitPrice;
				objModelItem.AccountReceivable = objModelItem.QuotePrice * objModelItem.Quantity; 
				objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
				objModelItem.SalesPromotionMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
				
				objModelItem.LargessID = objModelGiftToken.GiftTokenID;
        		objModelItem.IsSalesPromotion = true;
				objModelItem.SalesPromotionID = objModelGiftToken.SalesPromotionID;
				objModelItem.BluePrintID = objModelGiftToken.BluePrintID;
				objModelItem.PreferentialQuomodoIDs = objModelGiftToken.PreferentialQuomodoID;

				//更新该赠券的统计数据
				objModelGiftToken.GiftTokenCount = objModelItem.Quantity;

				// A token price of zero or less chooses the 0050 name format; a positive price
				// chooses 0051.
				if(!(objModelGiftToken.GiftTokenUnitPrice > 0))
				{
					objModelItem.ItemName = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0050, objModelItem.ItemName);
				}
				else
				{
					objModelItem.ItemName = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0051, objModelItem.ItemName);
				}
				Update(objModelItem, objModelItem.RowIndex);
				blReturn = true;
			}
			return blReturn;
		}

		/// <summary>
		/// 判断赠券是否已存在
		/// </summary>
		/// <param name="largessesID"></param>
		/// <returns></returns>
		private bool IsGiftTokenInsert(string largessesID)
        {
            // Membership is checked in both tables, the same ones ReadGiftToken searches.
            if (hashGiftTokenAddMoney.Contains(largessesID))
            {
                return true;
            }
            if (hashGiftTokenNoMoney.Contains(largessesID))
            {
                return true;
            }
            return false;
        }

		/// <summary>
		/// 向Table中整体赋值
		/// </summary>
		public DataTable Table
		{
			set
			{
				var table = value;
				// Existing rows are dropped after the copies are added, so the grid is never empty and
				// keeps its current cell. Columns are matched by name, so each source column must
				// exist in this table.
				AcceptChanges();
				DataRow[] oldRows = Select();
				table.AcceptChanges();
				for (int k = 0; k < table.Rows.Count; k++)
				{
					DataRow row = NewRow();
					for (int i = 0; i < table.Columns.Count; i++)
					{
						row[table.Columns[i].ColumnName] = table.Rows[k][table.Columns[i].ColumnName];
					}
					Rows.Add(row);
				}
				foreach (DataRow oldRow in oldRows)
				{
					Rows.Remove(oldRow);
				}
				// Passes Count, which after the rebuild is the index of the last row.
				SelecteGuidRow(Count);
			}
		}

		/// <summary>
		/// 是否促销组结束行
		/// </summary>
		public bool IsEndPromotionGroup(int index)
		{
			// Rows are scanned from index up to, but not including, Count, so the last row is
			// never examined.
			if (Count.Equals(0))
			{
				return false;
			}
			for (int i = index; i < Count; i++)
			{
				if (Tools.GetBoolColumnValue(Rows[i]["fbitEndPromotion"]))
					return true;
			}
			return false;
		}

		/// <summary>
		/// 零售单类型
		/// </summary>
		public int ItemModel
		{
			get
			{
                // Defaults to 1 and otherwise takes the value from the first row whose
                // ftinItemModel is not 2.
                int intItemModel = 1;
                var objDataView = new DataView(this);
                objDataView.RowFilter = "ftinItemModel<>2";
                if (objDataView.Count > 0)
                {
                    intItemModel = Tools.GetIntColumnValue(objDataView[0]["ftinItemModel"]);
                }
				return intItemModel;
			}
		}

        /// <summary>
        /// 零售明细提示
        /// </summary>
		public XmlElement XmlRetailMessageBox
		{
			get
			{
				return xmlRetailMessage;
			}
			set
			{
				xmlRetailMessage = value;
			}
		}

        /// <summary>
        /// 明细的个数
        /// </summary>
        public int Count
        {
            get
            {
                // One row is left out of the count, so loops written as i < Count skip the last
                // row and an empty table gives -1.
                return Rows.Count - 1;
            }
        }
		
		/// <summary>
		/// 是否存在退货商品行
		/// </summary>
		public bool IsExistBackItem
		{
			get
			{
				bool blResult = false;
				// The first row that decides ends the loop. An ECOrder return type gives true once
				// there is at least one counted row. An e-commerce row gives false. A negative
				// quantity gives true.
				for (int i = 0; i < Count; i++)
				{
					if (CurReturnType == ReturnType.ECOrder)
					{
						blResult = true;
						break;
					}
					if (Tools.GetStringColumnValue(Rows[i]["fchrECOrderDetailID"]).Length > 0 ||
						Tools.GetStringColumnValue(Rows[i]["fchrDRPECOrderDetailID"]).Length > 0) //电商订单和DRP电商订单
					{
						blResult = false;
						break;
					}
					if (Tools.GetDblColumnValue(Rows[i]["flotQuantity"]) < 0)
					{
						blResult = true;
						break;
					}
				}
				return blResult;
			}
		}

		/// <summary>
		/// 所有商品行是退货
		/// </summary>
		public bool IsAllBackItem
		{
			get
			{


				// An empty detail gives false. Otherwise any row with a quantity of zero or more,
				// or with an e-commerce order ID, makes the result false.
				if (Count.Equals(0))
				{
					return false;
				}
				bool blResult = true;
				for (int i = 0; i < Count; i++)
				{
					if (CurReturnType == ReturnType.ECOrder)
					{
						blResult = true;
						break;
					}
					if (Tools.GetStringColumnValue(Rows[i]["fchrECOrderDetailID"]).Length > 0 ||
						Tools.GetStringColumnValue(Rows[i]["fchrDRPECOrderDetailID"]).Length > 0) //电商订单和DRP电商订单
					{
						blResult = false;
						break;
					}

					if (Tools.GetDblColumnValue(Rows[i]["flotQuantity"]) >= 0)
					{
						blResult = false;
						break;
					}
				}
				return blResult;
			}
		}

		/// <summary>
		/// 用于判断是否选择单品不为空且单品是否为退货单
		/// </summary>
		public bool IsAllReferBackItem
		{
			get
			{
				if (Count.Equals(0))
				{
					return false;
				}
				bool blResult = true;
				for (int i = 0; i < Count; i++)
				{
					if (CurReturnType == ReturnType.ECOrder)
					{
						blResult = false;
						break;
					}
					if (Tools.GetStringColumnValue(Rows[i]["fchrECOrderDetailID"]).Length > 0 ||
						Tools.GetStringColumnValue(Rows[i]["fchrDRPECOrderDetailID"]).Length > 0) //电商订单和DRP电商订单
					{
						blResult = false;
						break;
					}

					// Each row must have a negative quantity and a non-empty fchrCoRetailDetailID.
					// Here an ECOrder return type gives false instead of true.
					if (Tools.GetDblColumnValue(Rows[i]["flotQuantity"]) >= 0 || string.IsNullOrEmpty(Rows[i]["fchrCoRetailDetailID"].ToString()))
					{
						blResult = false;
						break;
					}
				}
				return blResult;
			}
		}

		/// <summary>
		/// 更新销售人员的信息，用于异常退货回填
		/// </summary>
		/// <param name="RowNum">需要更新信息的行</param>
		/// <param name="EmployeeName">销售人员名称</param>
		/// <param name="EmployeeID">销售人员的ID</param>
		/// <param name="EmployeeCode">销售人员号</param>
		public bool UpdateEmployeeInfo(int RowNum, string EmployeeName, string EmployeeID, string EmployeeCode)
		{
			// Valid rows are 0 to Count - 1, so the last row is rejected as well as negative
			// indexes.
			if (Count > RowNum && RowNum >= 0)
			{ 
				Rows[RowNum]["fchrEmployeeName"] = EmployeeName;
				Rows[RowNum]["fchrEmployeeID"] = EmployeeID;
				Rows[RowNum]["fchrEmployeeCode"] = EmployeeCode;
			}
			else
				return false;

			return true;
		}

		/// <summary>
		/// 更新销售人员的信息，用于异常退货回填
		/// </summary>
		/// <param name="EmployeeName">销售人员名称</param>
		/// <param name="EmployeeID">销售人员的ID</param>
		/// <param name="EmployeeCode">销售人员号</param>
		public bool UpdateEmployeeInfo(string EmployeeName, string EmployeeID, string EmployeeCode)
		{
			for (int i = 0; i < Count; i++)
			{
				// Per-row results are ignored and the method returns false whatever happens.
				UpdateEmployeeInfo(i, EmployeeName, EmployeeID, EmployeeCode);
			}
			return false;
		}

		/// <summary>
		/// 用于计算相除
		/// </summary>
		/// <param name="subNum">被除数</param>
		/// <param name="pNum">除数</param>
		/// <returns>结果</returns>
		public static double Mod(double subNum, double pNum)
		{
			// A zero divisor returns 1 instead of dividing; for example, Mod(6, 0) is 1 and Mod(6,
			// 3) is 2.
			if(pNum == 0)
			{
				return 1;
			}
			else
			{
				return subNum / pNum;
			}
		}

		/// <summary>
		/// 零售消息
		/// </summary>
		public static XmlElement RetailXmlMessage
		{
			// Reads the same static xmlRetailMessage field as the instance property
			// XmlRetailMessageBox, so setting either one changes the text for every instance.
			get
			{
				return xmlRetailMessage;
			}
			set
			{
				xmlRetailMessage = value;
			}
		}

		/// <summary>
		/// 参照UI模板名称
		/// </summary>
		public static string TemplateName
		{
			get
			{
				return templateName;
			}
			set
			{
				templateName = value;
			}
		}

		/// <summary>
		/// 弹出提示消息
		/// </summary>
		/// <param name="ModelName"></param>
		/// <param name="MessCode"></param>
		/// <param name="Replace0"></param>
		/// <param name="Replace1"></param>
		/// <param name="Replace2"></param>
		/// <returns></returns>
		public static DialogResult MessageBox(string ModelName, string MessCode, string Replace0, string Replace1, string Replace2)
		{
			string strStyle = "", strMessage = "";
			var result = DialogResult.No;

			string strXPath = string.Format("{0}/{1}", ModelName, MessCode);
			// The XPath is relative to xmlRetailMessage, so the ModelName/MessCode node must exist
			// or the attribute reads below will fail.
			var xRetailMessageBox = xmlRetailMessage.SelectSingleNode(strXPath) as XmlElement;

			strStyle = xRetailMessageBox.GetAttribute("显示类型");
			strMessage = xRetailMessageBox.GetAttribute("提示信息");
            // Literal backslash-n and backslash-r sequences in the stored text become real line
            // breaks before up to three {0}–{2} placeholders are filled.
            strMessage = strMessage.Replace(@"\n", "\n");
			strMessage = strMessage.Replace(@"\r", "\r");//零售消息换行
			strMessage=string.Format(strMessage,Replace0,Replace1,Replace2);

			switch (strStyle)
			{
				case "异常":
					RetailMessageBox.ShowException(strMessage);
					break;
				case "感叹":
					RetailMessageBox.ShowExclamation(strMessage);
					break;
				case "消息":
					// If the retail information box throws, the plain Windows Forms box shows the
					// same text instead.
					try
					{
						RetailMessageBox.ShowInformation(strMessage);
					}
					catch
					{
						System.Windows.Forms.MessageBox.Show(null, strMessage, UFIDA_Retail_Discount.RES_STR_INFO_0029, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
					}
					break;
				case "系统消息":
					System.Windows.Forms.MessageBox.Show(null, strMessage, UFIDA_Retail_Discount.RES_STR_INFO_0029, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
					break;
				case "询问":
					string strDefButton = Tools.GetStringAttribute(xRetailMessageBox, "默认按钮");
					// A default-button attribute of "否" (No) makes the second button the default.
					// Only this question style returns the user's answer; every other style
					// returns No.
					if (strDefButton.Equals("否"))
					{
						result = RetailMessageBox.ShowQuestion(strMessage, MessageBoxDefaultButton.Button2);
					}
					else
					{
						result = RetailMessageBox.ShowQuestion(strMessage, MessageBoxDefaultButton.Button1);
					}
					break;
				case "错误":
					RetailMessageBox.ShowError(strMessage);
					break;
				case "警告":
					RetailMessageBox.ShowWarning(strMessage);
					break;
                case "常规":
		            RetailMessageBox.Show(strMessage);
		            break;
		        default:
		            // Unknown style names fall back to a warning.
		            RetailMessageBox.ShowWarning(strMessage);
		            break;
		    }
			return result;
		}
        public static DialogResult MessageBox(string ModelName, string MessCode, string Replace0, string Replace1)
        {
            return MessageBox(ModelName, MessCode, Replace0, Replace1, "");
        }
		public static DialogResult MessageBox(string ModelName, string MessCode)
		{
			return MessageBox(ModelName, MessCode, "", "", "");
		}
		public static DialogResult MessageBox(string ModelName, string MessCode, string Replace0)
		{
			return MessageBox(ModelName, MessCode, Replace0, "", "");
		}

		/// <summary>
		/// 是否促销状态
		/// </summary>
		public static bool IsSaleState
		{
			get
			{
				return blSaleState;
			}
			set
			{
				blSaleState = value;
			}
		}

        /// <summary>
        /// 控制退货返现前判断
        /// </summary>
        public static bool IsSetAllowReturn
        {
            get { return isSetAllowReturn; }
            set { isSetAllowReturn = value; }

        }

        /// <summary>
        /// 是否自动弹出会员导入界面
        /// </summary>
        public bool AutoPopVipImport
        {
            get { return autoPopVipImport; }
            set { autoPopVipImport = value; }
        }

        public string EmployeeID
        {
            get
            {
                return fchrEmployeeID;
            }
            set
            {
                fchrEmployeeID = value;
                // An empty ID switches AutoPopVipImport on, and a non-empty one leaves it as it
                // was. A null value would throw on Equals.
                if (fchrEmployeeID.Equals(""))
                {
                    AutoPopVipImport = true;
                }
            }
        }

        public string EmployeeName
        {
            get
            {
                return fchrEmployeeName;
            }
            set
            {
                fchrEmployeeName = value;
            }
        }

        public string EmployeeCode
        {
            get
            {
                return fchrEmployeeCode;
            }
            set
            {
                fchrEmployeeCode = value;
            }
        }
    }
}
