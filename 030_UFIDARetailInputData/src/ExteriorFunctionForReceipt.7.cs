/*
 * Handlers on a receipt entry form that manage the unit of measure for the current detail row.
 * GetRequireUnit runs the stored procedure procGetItemDepositInfo for the item. It writes the
 * first returned row's base unit, requisition unit, rate and price into the detail row and the
 * form controls, then binds the unit list to the "计量单位" combo box. QuantityChanged, and
 * UnitSelectedIndexChanged through it, copy the combo's selected unit into the controls and
 * rescale quantities, prices and the day grid by the rate. The "fchrIsChange" control is set to
 * "1" around each rebinding of the combo, and QuantityChanged returns at once while it holds "1".
 * InitUnit empties the combo when no unit ID is set.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
	public partial class ExteriorFunctionForReceipt
	{
		/// <summary>
		/// Builds a Display/Value unit list from the query and fills the row and controls. Rows
		/// that already carry both unit IDs only get their combo refreshed.
		/// </summary>
		public void GetRequireUnit(object sender, ExternalMethodCallArgs args)
		{
			IValueControl itemControl = sender as IValueControl;
			// The current row is looked up by the grid's current row index in the detail table and
			// may be null; every later step checks for null before using it.
			DataRow currentRow = args.HandleEvent.GetCurrentRow(args.HandleEvent.GetDataGrid().CurrentRowIndex, args.HandleEvent.GetDetailTable());
			// Value holds unit IDs and Display holds unit names. The same table is bound to the
			// combo in both places it is rebound below.
			DataTable unitTable = new DataTable("Items");
			unitTable.Columns.Add(new DataColumn("Display", typeof(string)));
			unitTable.Columns.Add(new DataColumn("Value", typeof(string)));
			// dataSet stays null when the query block is skipped, which makes the method return at
			// the null check after the first block.
			DataSet dataSet = null;
			if (currentRow != null && !string.IsNullOrEmpty(itemControl.ControlValue))
			{
				string itemId = "";
				if (string.IsNullOrEmpty(itemControl.ControlValue))
				{
					itemId = Tools.GetStringColumnValue(currentRow["fchrItemID"]);
				}
				else
				{
					itemId = itemControl.ControlValue;
				}
				if (string.IsNullOrEmpty(itemId))
				{
					return;
				}
				new QueryItemsFilter();
				// Each single quote in the item ID becomes four quotes, because the ID sits in a
				// literal nested inside the exec statement's own literal. For an ID A'1 the text
				// is exec procGetItemDepositInfo @fchrItemID='(''A''''1'')'.
				string cmdText = string.Format("exec procGetItemDepositInfo @fchrItemID='{0}'", "(''" + itemId.Replace("'", "''''") + "'')");
				try
				{
					// A null result or an exception shows a message and returns before any
					// control, row value or combo is touched.
					dataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, cmdText);
					if (dataSet == null)
					{
						RetailMessageBox.ShowExclamation("查询失败：返回记录集为空！");
						return;
					}
				}
				catch (Exception ex)
				{
					Logger.WriteLine(ex.Message);
					RetailMessageBox.ShowExclamation(ex.Message);
					return;
				}
				// An empty result returns silently, leaving the unit list unbound and the row
				// unchanged.
				if (dataSet.Tables.Count == 0 || dataSet.Tables[0].Rows.Count == 0)
				{
					return;
				}
				// The base unit (fchrUnitID/fchrUnitName) of the first result row is always the
				// first list entry.
				DataRow baseUnitRow = unitTable.NewRow();
				baseUnitRow["Display"] = dataSet.Tables[0].Rows[0]["fchrUnitName"];
				baseUnitRow["Value"] = dataSet.Tables[0].Rows[0]["fchrUnitID"];
				unitTable.Rows.Add(baseUnitRow);
				if (dataSet.Tables.Count != 0 || dataSet.Tables[0].Rows.Count != 0)
				{
					// The requisition unit is added as a second entry only when its ID differs
					// from the base unit ID, so the list holds one or two entries.
					if (Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrUnitID"]) != Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"]))
					{
						DataRow requireUnitRow = unitTable.NewRow();
						requireUnitRow["Display"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitName"];
						requireUnitRow["Value"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"];
						unitTable.Rows.Add(requireUnitRow);
					}
				}
				IValueControl isChangeControl = HandleEventHelper.FindControl("fchrIsChange", args.HandleEvent.SourceForm) as IValueControl;
				isChangeControl.ControlValue = "1";
				ExComboBox unitComboBox = HandleEventHelper.FindControl("计量单位", args.HandleEvent.SourceForm) as ExComboBox;
				unitComboBox.ComboBox.BeginUpdate();
				unitComboBox.ComboBox.DataSource = unitTable;
				unitComboBox.ComboBox.DisplayMember = "Display";
				unitComboBox.ComboBox.ValueMember = "Value";
				// The combo selects the unit ID already stored on the row, not the one just
				// queried.
				unitComboBox.SelectByValue(Tools.GetStringColumnValue(currentRow["fchrUnitID"]));
				unitComboBox.ComboBox.EndUpdate();
				isChangeControl.ControlValue = "0";
			}
			// A row that already has a unit ID and a requisition unit ID keeps its values. Only
			// the combo rebinding above applies to it.
			if (currentRow != null && !string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fchrUnitID"])) && !string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fchrRequireVouchUnitID"])) && !string.IsNullOrEmpty(itemControl.ControlValue))
			{
				return;
			}
			// Past this point the query has succeeded, so every dataSet.Tables[0].Rows[0] read
			// below has a row.
			if (currentRow == null || dataSet == null)
			{
				return;
			}
			IValueControl unitIdControl = HandleEventHelper.FindControl("fchrUnitID", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl unitNameControl = HandleEventHelper.FindControl("fchrUnitName", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl unitQuotePriceControl = HandleEventHelper.FindControl("flotUnitQuotePrice", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl quantityControl = HandleEventHelper.FindControl("flotQuantity", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl rmUnitQuantityControl = HandleEventHelper.FindControl("flotRMUnitQuantity", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl quotePriceControl = HandleEventHelper.FindControl("flotQuotePrice", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl quotePrice0Control = HandleEventHelper.FindControl("flotQuotePrice0", args.HandleEvent.SourceForm) as IValueControl;
			// A row with no unit yet defaults to the requisition unit and its price in the
			// controls.
			if (string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fchrUnitID"])))
			{
				unitIdControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"]);
				unitNameControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitName"]);
				unitQuotePriceControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["flotPrice"]);
				// Row columns are written only when the row has an item ID; otherwise only the
				// controls change.
				if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fchrItemID"])))
				{
					currentRow["fchrUnitID"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"];
					currentRow["fchrUnitName"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitName"];
					currentRow["fchrRMUnitID"] = dataSet.Tables[0].Rows[0]["fchrUnitID"];
					currentRow["fchrRMUnitName"] = dataSet.Tables[0].Rows[0]["fchrUnitName"];
					currentRow["fchrRequireVouchUnitID"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"];
					currentRow["fchrRequireVouchUnitName"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitName"];
					currentRow["flotRate"] = dataSet.Tables[0].Rows[0]["flotRate"];
					currentRow["flotUnitUseQuantity"] = currentRow["flotUseQuantity"];
					// When the row's item ID differs from the fchrRMUnitID just stored,
					// flotQuotePrice is the unit price divided by the rate: a price of 12 at rate
					// 6 gives 2. Otherwise the price is copied unchanged.
					if (Tools.GetStringColumnValue(currentRow["fchrItemID"]) != Tools.GetStringColumnValue(currentRow["fchrRMUnitID"]))
					{
						currentRow["flotUnitQuotePrice"] = dataSet.Tables[0].Rows[0]["flotPrice"];
						currentRow["flotQuotePrice"] = Tools.GetDblColumnValue(currentRow["flotUnitQuotePrice"]) / Tools.GetDblColumnValue(currentRow["flotRate"]);
					}
					else
					{
						currentRow["flotUnitQuotePrice"] = dataSet.Tables[0].Rows[0]["flotPrice"];
						currentRow["flotQuotePrice"] = currentRow["flotUnitQuotePrice"];
					}
				}
			}
			else
			{
				// The row's own unit is kept for display. Its base unit, requisition unit ID, rate
				// and unit price are refreshed from the query.
				unitIdControl.ControlValue = Tools.GetStringColumnValue(currentRow["fchrUnitID"]);
				unitNameControl.ControlValue = Tools.GetStringColumnValue(currentRow["fchrUnitName"]);
				currentRow["fchrRMUnitID"] = dataSet.Tables[0].Rows[0]["fchrUnitID"];
				currentRow["fchrRMUnitName"] = dataSet.Tables[0].Rows[0]["fchrUnitName"];
				currentRow["fchrRequireVouchUnitID"] = dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"];
				currentRow["flotRate"] = dataSet.Tables[0].Rows[0]["flotRate"];
				currentRow["flotUnitQuotePrice"] = dataSet.Tables[0].Rows[0]["flotPrice"];
				// Use quantity and the unit price control are seeded only when flotUnitUseQuantity
				// is still empty, so values already entered are not overwritten.
				if (string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["flotUnitUseQuantity"])))
				{
					currentRow["flotUnitUseQuantity"] = currentRow["flotUseQuantity"];
					unitQuotePriceControl.ControlValue = Tools.GetStringColumnValue(currentRow["flotUnitQuotePrice"]);
				}
			}
			// In both branches above, these controls are set from the query row, not from the
			// detail row.
			IValueControl rmUnitIdControl = HandleEventHelper.FindControl("fchrRMUnitID", args.HandleEvent.SourceForm) as IValueControl;
			rmUnitIdControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrUnitID"]);
			IValueControl rmUnitNameControl = HandleEventHelper.FindControl("fchrRMUnitName", args.HandleEvent.SourceForm) as IValueControl;
			rmUnitNameControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrUnitName"]);
			IValueControl requireUnitIdControl = HandleEventHelper.FindControl("fchrRequireVouchUnitID", args.HandleEvent.SourceForm) as IValueControl;
			requireUnitIdControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitID"]);
			IValueControl requireUnitNameControl = HandleEventHelper.FindControl("fchrRequireVouchUnitName", args.HandleEvent.SourceForm) as IValueControl;
			requireUnitNameControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["fchrRequireVouchUnitName"]);
			IValueControl rateControl = HandleEventHelper.FindControl("flotRate", args.HandleEvent.SourceForm) as IValueControl;
			rateControl.ControlValue = Tools.GetStringColumnValue(dataSet.Tables[0].Rows[0]["flotRate"]);
			IValueControl changeFlagControl = HandleEventHelper.FindControl("fchrIsChange", args.HandleEvent.SourceForm) as IValueControl;
			changeFlagControl.ControlValue = "1";
			ExComboBox unitSelector = HandleEventHelper.FindControl("计量单位", args.HandleEvent.SourceForm) as ExComboBox;
			unitSelector.ComboBox.BeginUpdate();
			unitSelector.ComboBox.DataSource = unitTable;
			unitSelector.ComboBox.DisplayMember = "Display";
			unitSelector.ComboBox.ValueMember = "Value";
			// The selection follows the unit ID control set above, which may be the requisition
			// unit default rather than the row's earlier value.
			unitSelector.SelectByValue(Tools.GetStringColumnValue(unitIdControl.ControlValue));
			unitSelector.ComboBox.EndUpdate();
			changeFlagControl.ControlValue = "0";
			// When the selected unit differs from the base unit, the base-unit quantity is the
			// rate times the quantity: rate 6 and quantity 2 give 12. The quote price is the unit
			// price times the rate. "Q" and "P" are the formats passed to Tools.FormatText for
			// quantities and prices.
			if (unitIdControl.ControlValue != rmUnitIdControl.ControlValue)
			{
				rmUnitQuantityControl.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(rateControl.ControlValue) * Tools.GetDblColumnValue(quantityControl.ControlValue)), "Q");
				quotePriceControl.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(unitQuotePriceControl.ControlValue) * Tools.GetDblColumnValue(rateControl.ControlValue)), "P");
				quotePrice0Control.ControlValue = Tools.FormatText(quotePriceControl.ControlValue, "P");
				return;
			}
			// With the same unit, quantity is copied across and the quote price is only
			// reformatted in place.
			rmUnitQuantityControl.ControlValue = Tools.FormatText(quantityControl.ControlValue, "Q");
			quotePriceControl.ControlValue = Tools.FormatText(quotePriceControl.ControlValue, "P");
			quotePrice0Control.ControlValue = Tools.FormatText(quotePriceControl.ControlValue, "P");
		}

		/// <summary>
		/// Recomputes quantities and prices after the unit or quantity changes. It does nothing
		/// while "fchrIsChange" is "1" or before a base unit ID exists.
		/// </summary>
		public void QuantityChanged(object sender, ExternalMethodCallArgs args)
		{
			IValueControl changeFlagControl = HandleEventHelper.FindControl("fchrIsChange", args.HandleEvent.SourceForm) as IValueControl;
			if (changeFlagControl.ControlValue == "1")
			{
				return;
			}
			IValueControl unitIdControl = HandleEventHelper.FindControl("fchrUnitID", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl unitNameControl = HandleEventHelper.FindControl("fchrUnitName", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl rmUnitIdControl = HandleEventHelper.FindControl("fchrRMUnitID", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl rmUnitQuantityControl = HandleEventHelper.FindControl("flotRMUnitQuantity", args.HandleEvent.SourceForm) as IValueControl;
			HandleEventHelper.FindControl("fchrRequireVouchUnitID", args.HandleEvent.SourceForm);
			HandleEventHelper.FindControl("fchrRequireVouchUnitID", args.HandleEvent.SourceForm);
			HandleEventHelper.FindControl("fchrRequireVouchUnitName", args.HandleEvent.SourceForm);
			IValueControl quantityControl = HandleEventHelper.FindControl("flotQuantity", args.HandleEvent.SourceForm) as IValueControl;
			HandleEventHelper.FindControl("flotQuotePrice", args.HandleEvent.SourceForm);
			IValueControl rateControl = HandleEventHelper.FindControl("flotRate", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl useQuantityControl = HandleEventHelper.FindControl("flotUseQuantity", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl quotePriceControl = HandleEventHelper.FindControl("flotQuotePrice", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl unitQuotePriceControl = HandleEventHelper.FindControl("flotUnitQuotePrice", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl quotePrice0Control = HandleEventHelper.FindControl("flotQuotePrice0", args.HandleEvent.SourceForm) as IValueControl;
			IValueControl unitUseQuantityControl = HandleEventHelper.FindControl("flotUnitUseQuantity", args.HandleEvent.SourceForm) as IValueControl;
			ExComboBox unitComboBox = HandleEventHelper.FindControl("计量单位", args.HandleEvent.SourceForm) as ExComboBox;
			if (string.IsNullOrEmpty(rmUnitIdControl.ControlValue))
			{
				return;
			}
			// The unit ID and name come from the combo's current value and value name.
			unitIdControl.ControlValue = Tools.GetStringColumnValue(unitComboBox.ControlValue);
			unitNameControl.ControlValue = Tools.GetStringColumnValue(unitComboBox.ControlValueName);
			// An empty or zero unit price or unit use quantity is seeded from the base value. This
			// gives the rate conversions below a starting figure.
			if (string.IsNullOrEmpty(unitQuotePriceControl.ControlValue) || Tools.GetDblColumnValue(unitQuotePriceControl.ControlValue) == 0.0)
			{
				unitQuotePriceControl.ControlValue = Tools.FormatText(quotePriceControl.ControlValue, "P");
			}
			if (string.IsNullOrEmpty(unitUseQuantityControl.ControlValue) || Tools.GetDblColumnValue(unitUseQuantityControl.ControlValue) == 0.0)
			{
				unitUseQuantityControl.ControlValue = Tools.FormatText(useQuantityControl.ControlValue, "Q");
			}
			// With a different unit and a non-empty rate, quantity is divided by the rate:
			// quantity 12 at rate 6 gives a base quantity of 2. Unit use quantity is multiplied by
			// the rate, and a unit price of 30 becomes a quote price of 5.
			if (unitIdControl.ControlValue != rmUnitIdControl.ControlValue && !string.IsNullOrEmpty(rateControl.ControlValue))
			{
				rmUnitQuantityControl.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(quantityControl.ControlValue) / Tools.GetDblColumnValue(rateControl.ControlValue)), "Q");
				useQuantityControl.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(unitUseQuantityControl.ControlValue) * Tools.GetDblColumnValue(rateControl.ControlValue)), "Q");
				quotePriceControl.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(unitQuotePriceControl.ControlValue) / Tools.GetDblColumnValue(rateControl.ControlValue)), "P");
				quotePrice0Control.ControlValue = Tools.FormatText(quotePriceControl.ControlValue, "P");
				ExUltraGrid dayGrid = HandleEventHelper.FindControl("dataGridDay", args.HandleEvent.SourceForm) as ExUltraGrid;
				// The grid is rebound to the dataset held in its Tag without scaling; dayTable is
				// not used further.
				if (dayGrid.Tag != null)
				{
					DataSet dayData = dayGrid.Tag as DataSet;
					DataTable dayTable = dayData.Tables[0];
					dayGrid.DataSource = dayData;
				}
				ExNumbericText inTranQuantity = HandleEventHelper.FindControl("flotInTranQuantity", args.HandleEvent.SourceForm) as ExNumbericText;
				// In-transit quantity is restored straight from its Tag, with no rate applied.
				inTranQuantity.ControlValue = Tools.GetStringColumnValue(inTranQuantity.Tag);
				return;
			}
			// With the same unit, or no rate, the unit-level values are copied back to the base
			// fields.
			rmUnitQuantityControl.ControlValue = Tools.FormatText(quantityControl.ControlValue, "Q");
			useQuantityControl.ControlValue = Tools.FormatText(unitUseQuantityControl.ControlValue, "Q");
			quotePriceControl.ControlValue = Tools.FormatText(unitQuotePriceControl.ControlValue, "P");
			quotePrice0Control.ControlValue = Tools.FormatText(quotePriceControl.ControlValue, "P");
			ExNumbericText inTranQuantityText = HandleEventHelper.FindControl("flotInTranQuantity", args.HandleEvent.SourceForm) as ExNumbericText;
			// In this branch the in-transit quantity is the Tag value divided by the rate: a Tag
			// of 18 at rate 3 gives 6.
			inTranQuantityText.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(inTranQuantityText.Tag) / Tools.GetDblColumnValue(rateControl.ControlValue)), "Q");
			ExUltraGrid dayGridView = HandleEventHelper.FindControl("dataGridDay", args.HandleEvent.SourceForm) as ExUltraGrid;
			if (dayGridView.Tag != null)
			{
				DataSet sourceData = dayGridView.Tag as DataSet;
				// Scaling a copy keeps the Tag dataset at its stored figures, which the other
				// branch rebinds. Dividing in place would compound over repeated changes.
				DataSet scaledData = sourceData.Copy();
				DataTable scaledTable = scaledData.Tables[0];
				// Only rows 0, 3, 1 and 4 of the first table are divided by the rate, in the six
				// columns 前6 to 前1. The table therefore needs at least five rows and all six
				// columns.
				int[] rowIndexes = new int[] { 0, 3, 1, 4 };
				string[] columnNames = new string[] { "前6", "前5", "前4", "前3", "前2", "前1" };
				foreach (int rowIndex in rowIndexes)
				{
					foreach (string columnName in columnNames)
					{
						scaledTable.Rows[rowIndex][columnName] = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(scaledTable.Rows[rowIndex][columnName]) / Tools.GetDblColumnValue(rateControl.ControlValue)), "Q");
					}
				}
				dayGridView.DataSource = scaledData;
			}
		}

		/// <summary>
		/// A unit selection runs the same recalculation as a quantity change.
		/// </summary>
		public void UnitSelectedIndexChanged(object sender, ExternalMethodCallArgs args)
		{
			this.QuantityChanged(sender, args);
		}

		/// <summary>
		/// Resets the combo to one blank entry when the unit ID control is empty; otherwise the
		/// combo is left as it is.
		/// </summary>
		public void InitUnit(object sender, ExternalMethodCallArgs args)
		{
			IValueControl unitIdControl = HandleEventHelper.FindControl("fchrUnitID", args.HandleEvent.SourceForm) as IValueControl;
			ExComboBox unitComboBox = HandleEventHelper.FindControl("计量单位", args.HandleEvent.SourceForm) as ExComboBox;
			if (string.IsNullOrEmpty(unitIdControl.ControlValue))
			{
				unitComboBox.ComboBox.BeginUpdate();
				unitComboBox.ComboBox.Text = "";
				// DataSource is cleared first because a WinForms ComboBox rejects changes to Items
				// while a data source is bound.
				unitComboBox.ComboBox.DataSource = null;
				unitComboBox.ComboBox.Items.Clear();
				unitComboBox.ComboBox.Items.Add("");
				unitComboBox.ComboBox.EndUpdate();
			}
		}
	}
}
