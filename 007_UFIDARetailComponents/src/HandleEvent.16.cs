/*
 * Saves a voucher by copying the form's header and grid tables into a new DataSet, checking it,
 * and sending it to one of two save back ends chosen by the template ID and system parameters.
 * After the save, per-serial-number error text is copied back into the grid's serial table, and
 * steps driven by the configuring XML element follow: receipt saving, POS printing, and closing or
 * clearing the form. SaveVouchMain returns the XML written back by the save call, and its early
 * exits return an empty string. Two private helpers turn a named condition element and a control's
 * property value into a SQL condition fragment. Two public handlers write a chosen position for
 * grid items into the ItemImagePosition table, one statement per item, and ask for confirmation
 * before clearing a position.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components {
    #region EventArgs
    public partial class HandleEvent {
        #region 单据保存
        //单据保存
        public string SaveVouchMain(XmlElement el, Control src) {
            // Receives the save call's output XML by ref and is the method's return value, so it
            // stays empty unless a save call fills it.
            string XMl = "";     //用于生成XML格式
            // Shared by the CheckFreeDatas step and both save calls; any non-empty value stops the
            // flow before the receipt and print steps.
            string errorstr = "";  //错误信息
            // An empty template ID is rejected only after the detail-row checks have passed.
            string templateID = UFIDA.Retail.Common.Tools.GetChildNodeValue(el, "DataSource");//模版ID
            // The DataSet handed to the save: it receives the Detail copy, an optional
            // serial-number copy, the Main table and a TemplateID extended property.
            DataSet newDs = new DataSet();
            // Stays bound to the grid, so clearing its tables at the end empties what is on
            // screen, while newDs holds only copies.
            DataSet tempds = null;
            DataTable newDetailDataTable = null;

            try {
                // The attribute must equal the lowercase string "true"; any other value, including
                // "True", skips the check.
                if (el.Attributes["CheckUserDef"] != null && el.Attributes["CheckUserDef"].Value.ToString() == "true") {
                    bool bCheckRet = CheckUserDef();
                    if (!bCheckRet) {
                        // A failed check returns an empty string without a message here; any
                        // message is left to CheckUserDef.
                        return "";
                    }
                }
                if (el.Attributes["CheckRequireDef"] != null && el.Attributes["CheckRequireDef"].Value.ToString() == "true") {
                    bool bCheckRet = CheckRequireDef();
                    if (!bCheckRet) {
                        return "";
                    }
                }
                #region 创建主表
                // The header table is renamed Main so that the save side can find it by name next
                // to Detail.
                DataTable newMainTable = CreateMainTable();//创建XML文件主表中的‘Main'
                newMainTable.TableName = "Main";//表名称：Main
                #endregion
                #region 获取Detail表
                if (InitFormClass.DGrid != null) {
                    // Empty rows are filtered out of the grid before its table is copied, so they
                    // are not in the Detail copy.
                    FilterEmptyRows(InitFormClass.DGrid);
                    //获得DataSource
                    tempds = (DataSet)InitFormClass.DGrid.DataSource;
                    // DataTable.Copy keeps the schema, the rows and their row states, so the saved
                    // data is separate from the grid while still carrying Added, Modified and
                    // Deleted marks.
                    newDetailDataTable = tempds.Tables[ApplicationConstraints.DetailTableName].Copy();//'Copy'方法复制DatrSet的数据结构和完整数据。返回与此 DataSet 具有相同结构（表架构、关系和约束）和相同数据的副本。
                    // Only the copy is renamed Detail; the grid's own table keeps its constant
                    // name.
                    newDetailDataTable.TableName = "Detail";
                    newDs.Tables.Add(newDetailDataTable);

                    #region 串号
                    if (tempds.Tables.Contains(ApplicationConstraints.SerialNoTableName)) {
                        // The serial-number copy keeps the same table name, which the copy-back
                        // code after the save relies on to find it in the result.
                        DataTable serialDataTable = tempds.Tables[ApplicationConstraints.SerialNoTableName].Copy();
                        serialDataTable.TableName = ApplicationConstraints.SerialNoTableName;
                        newDs.Tables.Add(serialDataTable);

                        //清空错误信息

                        for (int i = 0; i < tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; i++) {
                            // This clearing runs on the grid's table after the copy was made, so
                            // it resets what the user sees while the copy already in newDs keeps
                            // its earlier text.
                            if (tempds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo")) {
                                // Deleted and Detached rows are skipped because writing a field of
                                // a deleted row throws.
                                if (tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added || tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified || tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged) {
                                    tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"] = string.Empty;
                                }
                            }
                        }
                    }
                    #endregion
                }
                #endregion
                #region 是否是复制
                bool iscoypa = false;
                // Convert.ToBoolean accepts "true" or "false" in any case and throws on other
                // text, which lands in the outer catch.
                if (el.Attributes["IsCopy"] != null) {
                    iscoypa = Convert.ToBoolean(el.Attributes["IsCopy"].Value);
                }
                if (iscoypa) {
                    // AcceptChanges turns every Added or Modified row of the copies into Unchanged
                    // and removes Deleted rows, so a copied voucher reaches the save with no
                    // pending row changes.
                    newDs.AcceptChanges();
                }
                #endregion

                #region 是否允许表体无数据时仍保存
                bool allowSaveWithNoDetailData = false;
                if (el.Attributes["ContinueWhenNoDetailData"] != null) {//类似退货退货，无商品详细数据也能保存数据
                    // Used by vouchers that may be saved with no item rows; it defaults to false.
                    allowSaveWithNoDetailData = Convert.ToBoolean(el.Attributes["ContinueWhenNoDetailData"].Value);
                }
                // Without any grid there is no Detail table, and the save is refused unless empty
                // detail data is allowed.
                if (newDetailDataTable == null && (!allowSaveWithNoDetailData)) {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                    return "";
                }
                // The detail counts as empty when it has no rows, or exactly one row that
                // HasEmptyRow reports as blank; with two or more rows HasEmptyRow is never called.
                if (newDetailDataTable.Rows.Count < 1 || ((newDetailDataTable.Rows.Count == 1) && HasEmptyRow(InitFormClass.DGrid, newDetailDataTable))) {
                    if (!allowSaveWithNoDetailData) {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                        return "";
                    }
                }
                #endregion

                #region 获取表头信息
                // EexeFunctionError is set so that the caller can see that the action failed, in
                // addition to the message box.
                if (templateID == "") {
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0079);
                    EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                    return "";
                }
                //获取表头信息
                if (!GetChangedInfo(srcForm) && srcForm == null) {
                    // Reached only when GetChangedInfo returns false and srcForm is null; a false
                    // result while a form is present still continues.
                    return "";
                }
                #endregion

                #region 保存前判断
                // Only Function children whose Value is CheckFreeDatas do anything; any other
                // child is ignored.
                XmlNode beforeSaveNode = el.SelectSingleNode("BeforeSave");
                //满减送根据自由项生成多笔商品的
                if (beforeSaveNode != null) {
                    foreach (XmlNode node in beforeSaveNode.ChildNodes) {
                        switch (node.Name) {
                            case "Function":
                                if (node.Attributes.GetNamedItem("Value").Value == "CheckFreeDatas") {
                                    // Runs on the grid's live detail table, not on the copy; if
                                    // several such nodes exist, each later result overwrites
                                    // errorstr.
                                    errorstr = CheckFreeDatas(tempds.Tables[ApplicationConstraints.DetailTableName]);
                                }
                                break;
                            default: break;
                        }
                    }
                }

                // Any text returned by CheckFreeDatas aborts the save with the prefixed warning
                // and the failure flag.
                if (errorstr != "") {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + errorstr);
                    EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                    return "";
                }
                #endregion

                // The template ID travels with newDs as an extended property, so the save side
                // receives it together with the tables.
                newDs.ExtendedProperties.Add("TemplateID", templateID);
                //'ExtendedProperties' 获取与通用数据集关联的自定义用户信息。 
                newDs.Tables.Add(newMainTable);//将newMainTable添加至newDs。
                #region 根据配置保存至NC
                UFIDA.Retail.DataAccess.Data data = null;

                // The two _NC template IDs always take the Commerce path; Save_OtherIn and
                // Save_OtherOut take it only when BackSystem is NC5X and StoreType is 直营店. For
                // example, Save_OtherIn with any other BackSystem goes to Data.Save.
                if (templateID == "Save_InOutVouch_In_NC" || templateID == "Save_InOutVouch_Out_NC"
                    || (UFIDA.Retail.Common.Tools.GetStringSysPara("BackSystem") == "NC5X"
                    && UFIDA.Retail.Common.SysPara.GetString("StoreType") == "直营店" &&
                        (templateID == "Save_OtherIn" || templateID == "Save_OtherOut")
                    )
                ) {
                    UFIDA.Retail.Commerce.Commerce commerce = new UFIDA.Retail.Commerce.Commerce();
                    UFIDA.Retail.Commerce.XmlHelper xmlHelper = UFIDA.Retail.Commerce.XmlHelper.Instance;

                    // newDs is serialized to XML using the mapped template ID, and the output XML
                    // and error text come back through the ref arguments.
                    commerce.SaveVouch(xmlHelper.GetXmlFromDataSet(newDs, this.GetTemplateID(templateID)), ref XMl, ref errorstr);
                    //复制提示信息

                    try {
                        // The returned XML is parsed only when the save reported an error, so
                        // after a success newDs remains the DataSet that was sent.
                        if (errorstr != string.Empty) {
                            string xml = XMl;
                            if (xml != string.Empty) {
                                DataSet tmpDs = UFIDA.Retail.Commerce.XmlHelper.Instance.GetDataSetFromXml(xml);
                                // Rows are matched by position: row i of the returned serial table
                                // supplies the error text for row i of the grid's table, and only
                                // when both tables have an fchrErrorInfo column.
                                if (tempds != null && tempds.Tables.Contains(ApplicationConstraints.SerialNoTableName)) {
                                    for (int i = 0; i < tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; i++) {
                                        if (tempds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo") &&
                                          tmpDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo")
                                        ) {
                                            if (tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added ||
                                                tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified ||
                                                tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged) {
                                                // Both the grid row and the returned row must be
                                                // live (Added, Modified or Unchanged) before the
                                                // text is copied.
                                                if (tmpDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added ||
                                                    tmpDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified ||
                                                    tmpDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged) {
                                                    tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"] =
                                                        tmpDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"];
                                                }
                                            }
                                        }
                                    }

                                }
                                // From here on newDs refers to the parsed result, so the later
                                // Dispose acts on that DataSet.
                                newDs = tmpDs;

                            }
                        }
                    }
                    catch { }
                }
                else {
                    // This path passes newDs itself to Data.Save, and after the call the error
                    // text is read straight from newDs's serial table instead of from parsed XML.
                    data = new UFIDA.Retail.DataAccess.Data();
                    data.Save("<u/>", newDs, ref XMl, ref errorstr);
                    //复制提示信息
                    if (errorstr != string.Empty && tempds != null && tempds.Tables.Contains(ApplicationConstraints.SerialNoTableName)) {
                        // The copy-back runs only after a reported error and only when a grid
                        // DataSet with a serial table exists.
                        for (int i = 0; i < tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; i++) {
                            if (tempds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo") &&
                              newDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo")
                            ) {
                                if (tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added ||
                                    tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified ||
                                    tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged) {
                                    if (newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added ||
                                        newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified ||
                                        newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged) {
                                        tempds.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"] =
                                            newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"];
                                    }
                                }
                            }
                        }

                    }
                }
                #endregion 根据配置保存至NC

                #region 保存后 显示
                // Both values are filled from the output XML by GetPrimaryKeyAndNo; the print step
                // can overwrite what the receipt step filled.
                string primaryKeyVaule = "";//保存流水号
                string billNo = "";//提示单据号
                #region 收款流水号与交易流水处理
                // A child element named 收款 turns on receipt saving for this voucher.
                XmlElement gatheringSet = (XmlElement)el.SelectSingleNode("收款");
                // Defaults to true, can be overridden by the ClearDataGrid attribute, and is
                // overridden again by the receipt result when a 收款 element is present.
                bool clearDataGrid = true; //默认清空
                if (el.Attributes["ClearDataGrid"] != null) {
                    clearDataGrid = UFIDA.Retail.Common.Tools.GetBoolAttribute(el, "ClearDataGrid");
                }
                //赋值retail保存的流水号
                if (errorstr != "") {
                    // Error text is cut to its first 4000 characters for display; for example, a
                    // 5000-character error shows characters 0 to 3999 after the prefix.
                    if (errorstr.Length > 4000) {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + errorstr.Substring(0, 4000));
                    }
                    else {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + errorstr);
                    }
                    EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                    data = null;
                    return "";
                }
                if (gatheringSet != null) {
                    // The receipt is linked to the saved voucher through the fchrRetailVouchID and
                    // fchrCode values read from the output XML.
                    GetPrimaryKeyAndNo(XMl, "fchrRetailVouchID", "fchrCode", ref primaryKeyVaule, ref billNo);
                    //保存收款单
                    bool bResult = SaveGathering(gatheringSet, primaryKeyVaule, billNo, ref errorstr);
                    // A failed receipt save leaves the grid and controls filled instead of
                    // clearing them.
                    clearDataGrid = bResult;
                }
                #endregion
                #region 交易流水号
                //交易流水号
                XmlElement PrintElement = (XmlElement)el.SelectSingleNode("Print");
                // Value names the print handler and PrimaryKey names the field to read from the
                // output XML; an absent Print element skips printing.
                if (PrintElement != null) {
                    string printHandlerName = UFIDA.Retail.Common.Tools.GetStringAttribute(PrintElement, "Value");
                    string retailVouchPK = UFIDA.Retail.Common.Tools.GetStringAttribute(PrintElement, "PrimaryKey");
                    // The key found is written onto the Print element itself, so the XmlElement
                    // keeps the PrimaryKeyVaule attribute after this call returns.
                    GetPrimaryKeyAndNo(XMl, retailVouchPK, "fchrCode", ref primaryKeyVaule, ref billNo);
                    //POS打印需要使用赋值回来的主键
                    PrintElement.SetAttribute("PrimaryKeyVaule", primaryKeyVaule);
                    // Only PrintPosV2 is dispatched; any other handler name leaves just the
                    // attribute set.
                    if (printHandlerName == "PrintPosV2") {
                        PrintPosV2(PrintElement, src);
                    }
                }
                #endregion
                #endregion 保存后 显示
                data = null;
                Form ownerForm = src.FindForm();
                // HasChanged is reset so that the form no longer reports unsaved edits after a
                // successful save.
                if (ownerForm is IEditForm) {
                    ((IEditForm)ownerForm).HasChanged = false;
                }
                #region 显示提示
                // A non-empty value means the form was showing an existing voucher rather than
                // entering a new one.
                string preVouchID = GetMainFormPrimaryKeyValue();

                // A copied voucher always quits, and the existing-voucher branch below can call
                // QuitClick a second time.
                if (iscoypa) QuitClick(null, null);

                // For an existing voucher the form closes unless IsClose is present and false; for
                // example, no attribute closes it and IsClose="false" keeps it open.
                if (preVouchID != null && preVouchID.Length > 0) {  //上一次保存的单据号
                    if (el.Attributes["IsClose"] == null) {
                        QuitClick(null, null);
                    }
                    else {
                        bool bClose = Convert.ToBoolean(el.Attributes["IsClose"].Value);
                        if (bClose) {
                            QuitClick(null, null);
                        }
                    }

                }
                else if (clearDataGrid) {
                    // A new voucher with clearing on empties the grid's live tables, so the grid
                    // becomes blank; the serial, card-number and gift tables are cleared only when
                    // present.
                    tempds.Tables[ApplicationConstraints.DetailTableName].Clear();
                    if (tempds.Tables.Contains(ApplicationConstraints.SerialNoTableName)) {//如果串号表包含串号信息
                        tempds.Tables[ApplicationConstraints.SerialNoTableName].Clear();
                    }
                    if (tempds.Tables.Contains(ApplicationConstraints.SavingCardNOTableName)) {
                        tempds.Tables[ApplicationConstraints.SavingCardNOTableName].Clear();
                    }
                    if (tempds.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName)) {
                        tempds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Clear();
                    }
                    ClearControlValue();
                    // Disposes whichever DataSet newDs refers to at this point, which after a
                    // Commerce error is the parsed result.
                    newDs.Dispose();
                }

                // Reset again after the quit and clear steps so that the flag ends false whatever
                // those steps changed.
                if (ownerForm is IEditForm) {
                    ((IEditForm)ownerForm).HasChanged = false;
                }
                FocusFirstEditMainControl(SourceForm);
                #endregion
            }
            catch (Exception ex) {
                // Any exception sets the failure flag and shows its message; the method still
                // returns XMl as far as it was filled.
                EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                RetailMessageBox.ShowError(ex.Message);
            }
            return XMl;
        }
        #endregion

        #region 获取对应窗体的判断条件表达式，根据判断条件表达式生成查询窗体SQL语句的查询条件
        /// <summary>
        /// 根据判断条件表达式生成查询窗体SQL语句的查询条件
        /// </summary>
        /// <param name="xml"></param>
        /// <param name="strConditionName"></param>
        /// <returns></returns>
        private string GetConditionExpress(XmlNode xml, string strConditionName) {
            try {
                string errDesc = string.Empty;
                // A missing node or a node without children yields no condition.
                if (xml == null) { return ""; }
                if (xml.ChildNodes.Count < 1) { return ""; }
                // strConditionName is evaluated as an XPath relative to the node, and only its
                // first match is used.
                XmlElement x_01 = xml.SelectSingleNode(strConditionName) as XmlElement;
                string moreCondition = "";


                if (x_01 != null) {
                    string controlName = x_01.GetAttribute("Name");
                    string propertyName = x_01.GetAttribute("Property");
                    string express = x_01.GetAttribute("Express");
                    string judge = x_01.GetAttribute("判断语句");
                    string judgeDesc = x_01.GetAttribute("判断");
                    string judgeExpress = UFIDA.Retail.Common.Tools.GetStringAttribute(x_01, "判断表达式");

                    // Arguments bind by position: the 判断语句 attribute arrives as JudgeDesc (the
                    // error text) and the 判断 attribute arrives as sJudge (the on/off flag).
                    string condition = GetSingleExpress(controlName, propertyName, express, judge, judgeExpress, judgeDesc, ref errDesc);
                    // A failed validation is logged and produces no condition at all, rather than
                    // a partial one.
                    if (errDesc != "") {
                        UFIDA.Retail.Utility.Logger.WriteLine("HandleEvent.GetConditionExpress:" + errDesc);
                        return "";
                    }
                    if (condition != "") {
                        // Each condition gets a leading " And " so that several conditions could
                        // be joined; only one element is read here.
                        moreCondition = moreCondition + " And " + condition;
                    }
                }
                if (moreCondition != "") {
                    // Substring(4) drops the first four characters of " And "; for example, " And
                    // a=1" becomes " a=1", leaving a leading space.
                    return moreCondition.Substring(4);
                }
                return "";
            }
            catch (Exception ex) {
                // Exceptions, including a validation result that does not parse as a bool, are
                // logged, and an empty condition is returned.
                UFIDA.Retail.Utility.Logger.WriteLine(UFIDA.Retail.Common.Tools.GetExceptionMesssage(ex));
                return "";
            }

        }
        #endregion

        /// <summary>
        /// 获取窗体条件块的表达式
        /// </summary>
        private string GetSingleExpress(string controlName, string propertyName, string express, string JudgeDesc, string JudgeExpress, string sJudge, ref string ErrDesc) {
            // Without a control name there is nothing to read, so no condition is produced.
            if (controlName == "") { return ""; }
            // When no property is named, the control's ControlValue property is read.
            if (propertyName == "") { propertyName = "ControlValue"; }
            // A control that cannot be found yields no condition and no error text.
            Control ctrl = this.FindControl(controlName);

            if (ctrl == null) {
                return "";
            }
            // The property is read by reflection under the given name and turned into text with
            // ToString.
            string cValue = ctrl.GetType().InvokeMember(propertyName, BindingFlags.GetProperty, null, ctrl, null).ToString();

            // Validation is on only when the flag is 是, T or 1; any other value skips straight to
            // building the expression.
            if (sJudge == "是" | sJudge == "T" | sJudge == "1") {
                // A required value that is empty fails with JudgeDesc as the error text.
                if (cValue == "") {
                    ErrDesc = JudgeDesc;
                    return "";
                }
                if (JudgeExpress != "") {
                    // The raw value text is substituted into the expression before evaluation;
                    // NavigateExpress must yield something whose text is True or False, because
                    // bool.Parse throws on anything else.
                    JudgeExpress = JudgeExpress.Replace("ControlValue", cValue);
                    bool bTrue = bool.Parse(((object)UFIDA.Retail.Common.Tools.NavigateExpress(JudgeExpress)).ToString());
                    if (!bTrue) {
                        ErrDesc = JudgeDesc;
                        return "";
                    }

                }
            }
            // With no expression text the value is only validated and no condition is returned.
            if (express == "") {
                return "";
            }

            // Single quotes are doubled before substitution; for example, a value A'B turns
            // name='#ConstValue#' into name='A''B'.
            return express.Replace("#ConstValue#", cValue.Replace("'", "''"));
        }

        #region "更新位置信息"
        //更新位置信息
        public void UpdatePositionInfo(XmlElement el, Control src) {
            try {
                // Both position handlers do nothing except warn unless the IsSelfAdjustPostion
                // system parameter is on.
                bool isSelfAdjust = SysPara.GetBoolean("IsSelfAdjustPostion");
                if (!isSelfAdjust) {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0379);
                    return;
                }

                // A form without a grid returns silently.
                ExUltraGrid gridedit = GetDataGrid();

                if (gridedit == null) {
                    return;
                }

                // Works only on the grid's dtCheckDatas table, and within it only on rows whose
                // select column is true.
                DataTable dtDataSource = gridedit.dtCheckDatas;
                if (dtDataSource == null) {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0383);
                    return;
                }

                if (dtDataSource.Rows.Count == 0) {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0383);
                    return;
                }

                if (dtDataSource.Rows.Count > 0) {
                    frmBatchModify f = new frmBatchModify();
                    // SrcFromType 1 marks the dialog as opened from this handler; the other
                    // handler uses 2.
                    f.SrcFromType = 1; //标识货位
                    f.Init(this.InitFormClass, this.InitFormClass.TemplateID, "选择货位");

                    f.ShowDialog();

                    if (f.DialogResult == DialogResult.OK) {

                        // The chosen position comes back as the RefControl in the dialog's Tag,
                        // and an empty RefID means clearing the position.
                        RefControl refControl = f.Tag as RefControl;
                        string posID = refControl.RefID;
                        List<string> sqls = new List<string>();

                        Guid itemID;
                        string sql;
                        bool hasData;
                        DataTable dt;
                        string cmdsql;
                        foreach (DataRow dr in dtDataSource.Rows) {
                            if (UFIDA.Retail.Common.Tools.GetBoolColumnValue(dr[ApplicationConstraints.SelectColumnName])) {

                                // The item ID comes from the 商品id column; text that is not a GUID
                                // throws and ends the whole action in the catch below.
                                itemID = new Guid(UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["商品id"]));
                                // A query per item decides whether the item already has a row,
                                // which selects between UPDATE and INSERT.
                                sql = string.Format("select * from ItemImagePosition where fchrItemID='{0}' ", itemID);

                                hasData = false;

                                dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                                if (dt != null && dt.Rows.Count > 0) {
                                    hasData = true;
                                }

                                cmdsql = string.Empty;


                                // Four cases: existing row with a position gets an UPDATE,
                                // existing row without one gets fchrPosID set to null, a missing
                                // row gets an INSERT with fintSource 3 and ftinLevel 2, with or
                                // without fchrPosID.
                                if (hasData) {
                                    if (posID != string.Empty) {
                                        cmdsql = string.Format(" update ItemImagePosition set fchrPosID='{0}' where fchrItemID='{1}' ; ", new Guid(posID), itemID);
                                    }
                                    else { //清空位置信息
                                        cmdsql = string.Format(" update ItemImagePosition set fchrPosID=null where fchrItemID='{0}' ;", itemID);
                                    }
                                }
                                else {
                                    if (posID != string.Empty) {
                                        cmdsql = string.Format(" insert into ItemImagePosition(fchrPosID,fchrItemID ,fintSource ,ftinLevel ) values ('{0}','{1}',3,2) ; ", new Guid(posID), itemID);
                                    }
                                    else { //清空位置信息
                                        cmdsql = string.Format(" insert into ItemImagePosition(fchrItemID ,fintSource ,ftinLevel ) values ('{0}',3,2)  ;", itemID);
                                    }
                                }

                                // Item IDs are not de-duplicated here, so each selected row adds
                                // one statement.
                                sqls.Add(cmdsql);
                            }
                        }

                        // The check table is cleared before the confirmation question, so it is
                        // empty even when the user answers No.
                        dtDataSource.Rows.Clear();


                        // With no selected rows the method returns without any message.
                        if (sqls.Count == 0) return;


                        // Clearing positions asks for confirmation; a No answer only refreshes a
                        // list window and runs no SQL.
                        if (posID == string.Empty) {
                            DialogResult dr;
                            dr = RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0385);
                            if (dr == DialogResult.No) {
                                if (src.FindForm() is frmList) {
                                    RefreshWindow(el, src);
                                }
                                return;
                            }
                        }

                        // All statements are sent in one ExecuteCommands call after every item has
                        // been examined.
                        SqlAccess.ExecuteCommands(SysPara.ConnectionString, sqls.ToArray());

                        // The reported count is the number of statements, which here equals the
                        // number of selected rows.
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0380, sqls.Count.ToString()));

                        // Only a list window is refreshed; other forms keep showing their data
                        // unchanged.
                        if (src.FindForm() is frmList) {
                            RefreshWindow(el, src);
                        }



                    }
                }
            }
            catch (Exception exc) {
                // Errors are shown with a plain MessageBox and nothing is rethrown.
                MessageBox.Show(exc.Message);

            }
        }
        #endregion



        #region "批量更新调整货位信息"  //UpdateAdjustPositionInfo
        //更新调整货位信息
        public void UpdateAdjustPositionInfo(XmlElement el, Control src) {
            try {
                bool isSelfAdjust = SysPara.GetBoolean("IsSelfAdjustPostion");
                if (!isSelfAdjust) {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0379);
                    return;
                }

                ExUltraGrid gridedit = GetDataGrid();

                DataSet dsdata = null;
                if (gridedit == null) {
                    return;
                }
                // This handler reads every row of the grid's DTDetail table, not only selected
                // rows as the other handler does.
                dsdata = (DataSet)gridedit.DataSource;

                DataTable dtDataSource = dsdata.Tables["DTDetail"];
                // An empty table shows a warning but does not return; the row-count test below
                // skips the rest.
                if (dtDataSource.Rows.Count == 0) {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0384);
                }

                if (dtDataSource.Rows.Count > 0) {
                    frmBatchModify f = new frmBatchModify();
                    // SrcFromType 2 marks the dialog as opened from this handler.
                    f.SrcFromType = 2; //标识货位
                    f.Init(this.InitFormClass, this.InitFormClass.TemplateID, "选择货位");

                    f.ShowDialog();

                    if (f.DialogResult == DialogResult.OK) {
                        RefControl refControl = f.Tag as RefControl;
                        string posID = refControl.RefID;
                        List<string> sqls = new List<string>();
                        // Item IDs are de-duplicated, so rows for items A, A and B give two
                        // statements, and the message reports 2.
                        List<Guid> _itemids = new List<Guid>();
                        for (int i = 0; i < dtDataSource.Rows.Count; i++) {
                            DataRow dr = dtDataSource.Rows[i];
                            // The item ID is read from the fchritemid column; text that is not a
                            // GUID throws into the catch below.
                            Guid itemID = new Guid(UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["fchritemid"]));
                            if (!_itemids.Contains(itemID)) {
                                _itemids.Add(itemID);
                                // Only the first row for each item triggers the existence query
                                // and a statement.
                                string sql = string.Format("select * from ItemImagePosition where fchrItemID='{0}' ", itemID);
                                bool hasData = false;
                                System.Data.DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                                if (dt != null && dt.Rows.Count > 0) {
                                    hasData = true;
                                }
                                string cmdsql = string.Empty;
                                // The same four-way choice between UPDATE and INSERT, with or
                                // without a position, is used as in UpdatePositionInfo.
                                if (hasData) {
                                    if (posID != string.Empty) {
                                        cmdsql = string.Format(" update ItemImagePosition set fchrPosID='{0}' where fchrItemID='{1}' ; ", new Guid(posID), itemID);
                                    }
                                    else { //清空位置信息
                                        cmdsql = string.Format(" update ItemImagePosition set fchrPosID=null where fchrItemID='{0}' ;", itemID);
                                    }
                                }
                                else {
                                    if (posID != string.Empty) {
                                        cmdsql = string.Format(" insert into ItemImagePosition(fchrPosID,fchrItemID ,fintSource ,ftinLevel ) values ('{0}','{1}',3,2) ; ", new Guid(posID), itemID);
                                    }
                                    else { //清空位置信息
                                        cmdsql = string.Format(" insert into ItemImagePosition(fchrItemID ,fintSource ,ftinLevel ) values ('{0}',3,2)  ;", itemID);
                                    }
                                }
                                sqls.Add(cmdsql);
                            }
                        }

                        // With no rows there is nothing to run; unlike the other handler, DTDetail
                        // is not cleared here.
                        if (sqls.Count == 0) return;

                        // Clearing positions asks for confirmation with its own message; a No
                        // answer only refreshes a list window.
                        if (posID == string.Empty) {
                            DialogResult dr;
                            dr = RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0386);
                            if (dr == DialogResult.No) {
                                if (src.FindForm() is frmList) {
                                    RefreshWindow(el, src);
                                }
                                return;
                            }
                        }

                        // All statements run in one call, and the count message then reports the
                        // number of distinct items.
                        SqlAccess.ExecuteCommands(SysPara.ConnectionString, sqls.ToArray());

                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0380, sqls.Count.ToString()));

                        if (src.FindForm() is frmList) {
                            // Only a list window is refreshed after the update.
                            RefreshWindow(el, src);
                        }

                    }
                }
            }
            catch (Exception exc) {
                // Errors are shown with a plain MessageBox and are not rethrown.
                MessageBox.Show(exc.Message);

            }

        }

        #endregion
    }
    #endregion
}
