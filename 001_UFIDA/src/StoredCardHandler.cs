/*
 * Serves stored-value card requests. GetResult decrypts the incoming query and works out an
 * operation code from the root attributes or the fintType filter, and DealMethod branches on that
 * code. Most branches first ask SCHandUE whether the card belongs to the online service and, when
 * the connect type is not "1", send it there through DealMethodUE; other cards go to the
 * ClsStoredCard component or to SQL run through DatabaseUtility. Every parameter is read with
 * GetQueryFieldValue from MyFilter elements. Replies are an encoded DataSet, a raw online error
 * string, an empty string, or a WebSeriveResult envelope holding Base64 UTF-8 text, and the
 * languageType and dsStoredCard fields carry state between these methods.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using UFIDA.Retail.Utility;
using System.Xml;
using System.Collections;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Security.Principal;
using U8RM_LanguageLib;

/// <summary>
/// GetResult overrides the WebServiceHandlerBase entry point; most private members below are
/// reached through DealMethod.
/// </summary>
public class StoredCardHandler : WebServiceHandlerBase
{
    /// <summary>
    /// Scratch DataSet for the query helpers: GetStoredCardInfo, GetStoredCardsInfo,
    /// GetStoredCardInfoS, GetStoredCardRecord and GetStoredCarException each overwrite it,
    /// sometimes several times in one call, and read it back before returning, so its content is
    /// only meaningful inside a single helper call.
    /// </summary>
    private DataSet dsStoredCard;
    /// <summary>
    /// Localised message lookup. Every call passes languageType and a resource key, and each caller
    /// substitutes a hard-coded Chinese text when the lookup comes back null or empty.
    /// </summary>
    U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Gateway to the online card service. It handles card classification (isUECard,
    /// isCustomedCard), the DealMethodUE call that reports failure through its ErrString ref
    /// argument, and the conversion of online answers into DataSets.
    /// </summary>
    StoredCardHandlerUE SCHandUE = new StoredCardHandlerUE();
    /// <summary>
    /// Starts as "zh-CN". DealMethod replaces it from the Language filter only when the operation
    /// code came from fintType rather than from a root attribute. It is embedded in every Param XML
    /// and message lookup, and as an instance field it keeps the last value set on this instance
    /// for later requests.
    /// </summary>
    private string languageType = "zh-CN";

    public StoredCardHandler()
    {
    }

    /// <summary>
    /// Entry point that receives the encrypted query text and returns whatever DealMethod builds.
    /// Decryption and root-attribute parsing here run outside DealMethod's try block, so a failure
    /// at this stage propagates to the caller instead of becoming an error envelope.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string sType = "";
        string sCode = "";
        // Everything below works on the decrypted text; the raw argument is not used again.
        string queryDecryptXml = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(queryXml);

        // Only text beginning with "<Root" is inspected for a code here, and MethodID is preferred
        // over type. Root MethodID='2' gives "2", root type='7' gives "7", and a root with neither
        // leaves sType empty, so DealMethod reads the fintType filter instead.
        if (queryDecryptXml.StartsWith("<Root"))
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(queryDecryptXml);
            XmlAttribute attr = doc.DocumentElement.Attributes["MethodID"];
            if (attr != null)
                sType = attr.Value;
            if (string.IsNullOrEmpty(sType))
            {
                attr = doc.DocumentElement.Attributes["type"];
                if (attr != null)
                    sType = attr.Value;
            }
            doc = null;
        }

        // Component calls report failure by writing text into this ref object, and every branch
        // treats a non-empty ToString() as an error. It therefore has to start as an empty string,
        // because ToString() on null would throw.
        object Errdesc = "";
        // sCode is passed in DealMethod's resultXml position, so branches that store their output
        // in resultXml write into this local.
        return DealMethod(ref sType, ref sCode, queryDecryptXml, ref Errdesc);
    }

    /// <summary>
    /// 按操作类型分发处理储值卡请求
    /// </summary>
    /// <param name="sType"></param>
    /// <param name="resultXml"></param>
    /// <returns></returns>
    private string DealMethod(ref string sType, ref string resultXml, string queryDecryptXml, ref object Errdesc)
    {
        // Branch results are collected in returnValue. A reply can take five forms: an envelope
        // whose Error element carries Base64 UTF-8 text; an envelope whose body is a Base64
        // payload or empty; an encoded DataSet; an online ErrString returned untouched; or a plain
        // empty string. The empty string is returned by codes 8, 9, 14 and 16 on success and for
        // any code not listed.
        string returnValue = string.Empty;
        string sCode = string.Empty;
        string connectstring = "";

        // Outputs of DealMethodUE: resultUE receives its return value, ErrString its error text
        // and UEcardstatus a status it reports back. ErrString has to start empty because every
        // caller tests it with != "" right after the call.
        string resultUE = "";
        string UEcardstatus = "0";
        string ErrString = "";
        // Filled inside the consumption and sale loops, where it keeps the store of the last data
        // element; the consumption success reply then uses it.
        string storeDefineID = "";

        // A single XmlDocument reused by the batch branches (codes 2, 3 and 17) to walk the data
        // elements of the query.
        XmlDocument doc = new XmlDocument();
        // Reached when GetResult found no code in the root attributes. The code then comes from
        // the fintType filter, and only on this path is languageType refreshed from the Language
        // filter, which yields null when that filter is absent.
        if (string.IsNullOrEmpty(sType))
        {
            sType = this.GetQueryFieldValue(queryDecryptXml, "fintType");
            languageType = GetQueryFieldValue(queryDecryptXml, "Language");   //获取前段语言标志
        }

        try
        {
            // The connect type decides whether online cards are routed to SCHandUE, and an empty
            // answer becomes "1". In codes 0, 1, 2, 3, 5, 9, 10, 17 and 19 the value "1" sends
            // every card down the local path, whatever isUECard says. Codes 6, 8, 21, 22, 23 and
            // 25, and the helpers for codes 4 and 7, do not test it.
            string UEConnectType = SCHandUE.CheckOpenTaldaVel();
            if (string.IsNullOrEmpty(UEConnectType))
            {
                UEConnectType = "1";   //U8U易联类型默认
            }
            // Code 0, single card lookup. It is tried online first when allowed; otherwise, or
            // when the online service answers with an empty string and no error, GetStoredCardInfo
            // answers from the local tables.
            if (sType == "0")   //查询卡信息
            {
                Tracer.WriteLine("查询字符串：");
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                // fbitQueryByUE lets the caller force the local lookup by sending "0". An absent
                // filter gives null, which is not "0", so the online path stays allowed.
                string fbitQueryByUE = this.GetQueryFieldValue(queryDecryptXml, "fbitQueryByUE");
                if (UEConnectType != "1" && SCHandUE.isUECard(sCode) && fbitQueryByUE != "0")
                {
                    resultUE = SCHandUE.DealMethodUE(UEConnectType, "0", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);

                    // Online errors go back unwrapped: whatever text DealMethodUE placed in
                    // ErrString is the whole reply.
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                        return returnValue;
                    }
                    else
                    {
                        if (resultUE != "")
                        {
                            string fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                            // Turns the online answer into the card DataSet for the requested
                            // store. Null means the card is not visible here and is reported as
                            // prefix + card code + suffix, the same shape GetStoredCardInfo uses;
                            // for code "8801" the text is prefix, then 8801, then suffix.
                            DataSet dsStoreCard = SCHandUE.getStoreCardInfo(UEConnectType, sCode, resultUE, fchrStoreDefineID);
                            if (dsStoreCard != null)
                            {
                                resultXml = NetworkUtility.EncodeDataSet(dsStoreCard);
                            }
                            else
                            {
                                ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_NOCONTRCARD");
                                if (string.IsNullOrEmpty(ErrString))
                                {
                                    ErrString = "您无权查看卡号";
                                }
                                string storecardmess = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_RCARDNOINFO");
                                if (string.IsNullOrEmpty(storecardmess))
                                {
                                    storecardmess = "的信息或者卡号不存在";
                                }
                                returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + sCode + storecardmess)) + "</Error></WebSeriveResult>";
                                return returnValue;
                            }
                            returnValue = resultXml;
                            return returnValue;
                        }
                    }
                }
                // Local lookup. resultXml receives GetStoredCardInfo's full reply, which is
                // already either an encoded DataSet or an error envelope.
                resultXml = this.GetStoredCardInfo(queryDecryptXml);
                returnValue = resultXml;

            }
            else if (sType == "1")  //储值卡充值
            {
                Tracer.WriteLine("充值字符串：");
                // Code 1, recharge of one card. connectstring is the back-office connection that
                // the ClsStoredCard calls receive.
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                connectstring = DatabaseUtility.GetBackConnectionString();

                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                // Online recharge. A non-empty answer ends the request, returning the online error
                // raw or, on success, recording the operation locally through
                // setCardAmountsForSavelog. An empty answer falls through to the local recharge
                // below for the same card.
                if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                {
                    resultUE = SCHandUE.DealMethodUE(UEConnectType, "1", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);
                    if (resultUE != "")
                    {
                        if (ErrString != "")
                        {
                            returnValue = ErrString;
                        }
                        else
                        {//还要保存在线日志
                            StoredCard.setCardAmountsForSavelog(connectstring, queryDecryptXml, ref Errdesc);
                            if (Errdesc.ToString() != "")
                            {
                                returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                            }
                            else
                            {
                                returnValue = "<WebSeriveResult></WebSeriveResult>";
                            }
                        }
                        return returnValue;
                    }
                }
                // Local recharge, judged in three steps. Errdesc is checked first; then an empty
                // component return counts as a failure with its own text; only when both pass is
                // the record checked in the back office.
                object retStr = StoredCard.setCardAmountsForSave(connectstring, queryDecryptXml, ref Errdesc);
                Tracer.WriteLine("充值返回字符串：" + retStr);
                if (Errdesc.ToString() != "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                }
                else if (retStr.ToString() == "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("组件返回值异常")) + "</Error></WebSeriveResult>";
                }
                else
                {
                    Tracer.WriteLine("管理端校验充值是否成功：" + retStr);
                    // CheckStoreCardRecord confirms that a StoredCardRecord row exists for the
                    // request's fchrGatheringVouchDetailID. With no such ID in the query it
                    // passes, so a recharge without a gathering line is accepted on the
                    // component's result alone.
                    if (!this.CheckStoreCardRecord(queryDecryptXml))
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("管理端台账记录失败！")) + "</Error></WebSeriveResult>";
                    }
                    else//后台有操作记录
                    {
                        returnValue = "<WebSeriveResult></WebSeriveResult>";
                    }
                }

            }
            else if (sType == "2")  //储值卡消费
            {
                // Code 2, consumption over one or more data elements. Each element carries its own
                // card code and is routed either to the online batch or to the local batch.
                Tracer.WriteLine("消费字符串：");
                doc.LoadXml(queryDecryptXml);
                XmlNodeList dataNodes = doc.DocumentElement.SelectNodes("data");
                connectstring = DatabaseUtility.GetBackConnectionString();

                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                // Both batches start as "<Root>", and after closing they are compared with
                // "<Root></Root>", which is how an empty batch is detected. Online entries are
                // appended bare, while local ones are rewrapped in a data element.
                string ueCard = "<Root>";
                string nomCard = "<Root>";
                foreach (XmlNode dtNode in dataNodes)
                {
                    // sCode and storeDefineID are overwritten on every pass, so after the loop
                    // they hold the last element's values, which the success reply below uses.
                    sCode = this.GetQueryFieldValue(dtNode.InnerXml, "fchrStoredCode");
                    storeDefineID = this.GetQueryFieldValue(dtNode.InnerXml, "fchrStoreDefineID");
                    if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                    {
                        ueCard += "" + dtNode.InnerXml;
                    }
                    else
                    {
                        nomCard += "<data>" + dtNode.InnerXml + "</data>";
                    }
                }
                ueCard += "</Root>";
                nomCard += "</Root>";
                // The online batch goes first, sent with this request's code and no single card
                // code. A non-empty answer returns at once, so in a request that mixes online and
                // local cards the local batch is not processed on that path.
                if (ueCard != "<Root></Root>")
                {
                    resultUE = SCHandUE.DealMethodUE(UEConnectType, sType, ueCard, "", "", ref ErrString, ref UEcardstatus);
                    if (resultUE != "")
                    {
                        if (ErrString != "")
                        {
                            returnValue = ErrString;
                        }
                        else//还要保存在线日志
                        {
                            // The online debit is logged locally with setCardAmountslog, which
                            // receives the whole decrypted query rather than only the online
                            // batch.
                            StoredCard.setCardAmountslog(connectstring, queryDecryptXml, ref Errdesc);
                            if (Errdesc.ToString() != "")
                            {
                                returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                            }
                            else
                            {
                                // The success reply carries the last card code and its balance.
                                // GetQueryflotAmountValue fetches that balance with a second
                                // online lookup and yields "0" if the lookup reports an error.
                                returnValue = "<WebSeriveResult><Data><fchrStoredCardCode Value='" + sCode +
                                    "' /><flotAmount  Value='" + this.GetQueryflotAmountValue(UEConnectType, sCode, storeDefineID)
                                    + "'/></Data></WebSeriveResult>";
                            }
                        }
                        return returnValue;
                    }
                }
                if (nomCard != "<Root></Root>")
                {
                    // Local debit of the wrapped batch. The component's return text becomes the
                    // Base64 payload once Errdesc is empty and the record check passes.
                    resultXml = StoredCard.setCardAmounts(connectstring, nomCard, ref Errdesc).ToString();

                    if (Errdesc.ToString() != "")
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                    }
                    else
                    {
                        Tracer.WriteLine("管理端校验消费是否成功：" + queryDecryptXml);
                        // The record check reads fchrGatheringVouchDetailID from the whole query,
                        // so with several data elements it uses the first such filter in document
                        // order.
                        if (!this.CheckStoreCardRecord(queryDecryptXml))
                        {
                            returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("管理端台账记录失败！")) + "</Error></WebSeriveResult>";
                        }
                        else//后台有操作记录
                        {
                            resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(resultXml));
                            returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                        }
                    }
                }
                else
                {
                    // Reached when there is no local batch: either the request had no data
                    // elements, or its only cards were online ones whose call returned an empty
                    // string.
                    returnValue = "<WebSeriveResult></WebSeriveResult>";
                }

            }
            else if (sType == "3")  //储值卡退货
            {
                // Code 3, goods return, splits the data elements like consumption, with two
                // differences: both batches receive the elements' inner XML without a data
                // wrapper, and the online batch is sent with operation "2".
                Tracer.WriteLine("退货字符串：");
                doc.LoadXml(queryDecryptXml);
                XmlNodeList dataNodes = doc.DocumentElement.SelectNodes("data");
                string ueCard = "<Root>";
                string nomCard = "<Root>";
                connectstring = DatabaseUtility.GetBackConnectionString();
                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();

                foreach (XmlNode dtNode in dataNodes)
                {
                    sCode = this.GetQueryFieldValue(dtNode.InnerXml, "fchrStoredCode");

                    if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                    {
                        ueCard += dtNode.InnerXml;
                    }
                    else
                    {
                        nomCard += dtNode.InnerXml;
                    }
                }

                ueCard += "</Root>";
                nomCard += "</Root>";

                if (ueCard != "<Root></Root>")
                {
                    resultUE = SCHandUE.DealMethodUE(UEConnectType, "2", ueCard, "", "", ref ErrString, ref UEcardstatus);
                    if (resultUE != "")
                    {
                        if (ErrString != "")
                        {
                            returnValue = ErrString;
                        }
                        else//还要保存在线日志
                        {
                            // As with consumption, a successful online return is logged locally
                            // with setCardAmountslog, but the success reply here is an empty
                            // envelope with no balance.
                            StoredCard.setCardAmountslog(connectstring, queryDecryptXml, ref Errdesc);
                            if (Errdesc.ToString() != "")
                            {
                                returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                            }
                            else
                            {
                                returnValue = "<WebSeriveResult></WebSeriveResult>";
                            }
                        }
                        return returnValue;
                    }
                }
                if (nomCard != "<Root></Root>")
                {
                    // The local return uses setCardAmounts, the same call as consumption, and is
                    // followed by the same record check and Base64 payload.
                    resultXml = StoredCard.setCardAmounts(connectstring, nomCard, ref Errdesc).ToString();
                    if (Errdesc.ToString() != "")
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                    }
                    else
                    {
                        Tracer.WriteLine("管理端校验退货是否成功：" + queryDecryptXml);
                        if (!this.CheckStoreCardRecord(queryDecryptXml))
                        {
                            returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("管理端台账记录失败！")) + "</Error></WebSeriveResult>";
                        }
                        else//后台有操作记录
                        {
                            resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(resultXml));
                            returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                        }
                    }
                }
                else
                {
                    returnValue = "<WebSeriveResult></WebSeriveResult>";
                }
            }
            else if (sType == "4")  //客户端储值卡查询记录
            {
                // Code 4, operation history. GetStoredCardRecord merges online history with the
                // result of the local stored procedure.
                Tracer.WriteLine("储值卡消费记录查询：");
                resultXml = this.GetStoredCardRecord(UEConnectType, queryDecryptXml);
                returnValue = resultXml;
            }
            else if (sType == "5")  //客户端储值卡启用停用记录
            {
                Tracer.WriteLine("储值卡启用停用记录：");
                // Code 5, stopping or restarting a card. fbitIsStop carries the new state and is
                // read before routing, so both paths use the same value.
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                string fbitIsStop = this.GetQueryFieldValue(queryDecryptXml, "fbitIsStop");
                if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                {
                    resultUE = SCHandUE.DealMethodUE(UEConnectType, "5", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                    }
                    else
                    {
                        // After the online service accepts the change, updateCardStop writes the
                        // same flag into the local card row, so the local flag follows the online
                        // one.
                        SCHandUE.updateCardStop(sCode, fbitIsStop);
                        returnValue = "<WebSeriveResult></WebSeriveResult>";
                    }
                }
                else
                {
                    connectstring = DatabaseUtility.GetBackConnectionString();
                    string fchrStoredCardID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardID");
                    string fchrStoredCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                    string fchrOperator = this.GetQueryFieldValue(queryDecryptXml, "fchrOperator");
                    string fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                    string flotAmount = this.GetQueryFieldValue(queryDecryptXml, "flotAmount");
                    // An absent filter becomes an empty attribute here, because string.Format
                    // writes null arguments as empty text.
                    string sParameter = string.Format(@"<Param fchrStoredCardID='{0}' fchrStoredCardCode='{1}' strOperator='{2}' flotAmount='{3}' fbitIsStop='{4}' fchrStoreDefineID='{5}' Language='{6}'/>",
                                                      fchrStoredCardID, fchrStoredCode, fchrOperator, flotAmount, fbitIsStop, fchrStoreDefineID, this.languageType);
                    U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                    object strRets = "";
                    StoredCard.SetCardStopOrStart(connectstring, sParameter, ref strRets, ref Errdesc);
                    if (Errdesc.ToString() != "")
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                    }
                    else
                    {
                        // The component's strRets output is returned Base64-encoded inside the
                        // envelope body.
                        resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strRets.ToString()));
                        returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                    }
                }
            }
            else if (sType == "6")  //store_card_change
            {
                // Code 6, card change from an old code to a new one. isCustomedCard returns the
                // card ID, or an empty string when the card is unknown, and sets its check flag to
                // "1" for a stopped card.
                Tracer.WriteLine("换卡：");
                string fchrStoredCardNewID = "";
                string old_sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                string new_sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrNewStoredCode");
                string new_check = "";
                string old_check = "";
                fchrStoredCardNewID = SCHandUE.isCustomedCard(new_sCode, ref new_check);
                string fchrStoredCardID = SCHandUE.isCustomedCard(old_sCode, ref old_check);
                // The checks run in this order and the first failure wins: new card unknown, new
                // card stopped, old card stopped, old card unknown.
                if (fchrStoredCardNewID == "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("卡号：" + new_sCode + " 不存在！")) + "</Error></WebSeriveResult>";
                }
                else if (new_check == "1")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("卡号：" + new_sCode + " 已停用！")) + "</Error></WebSeriveResult>";
                }
                else if (old_check == "1")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("卡号：" + old_sCode + " 已停用！")) + "</Error></WebSeriveResult>";
                }
                else if (fchrStoredCardID == "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("卡号：" + old_sCode + " 不存在！")) + "</Error></WebSeriveResult>";
                }
                else
                {
                    bool UEold_sCode = SCHandUE.isUECard(old_sCode);
                    bool UEnew_sCode = SCHandUE.isUECard(new_sCode);
                    // An online card may not be the target. Because that case is caught first, the
                    // !UEnew_sCode test in the next condition always holds, and that branch
                    // reduces to "the old card is online".
                    if (UEnew_sCode)
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("卡号：" + new_sCode + " 为U会员卡不允许换卡")) + "</Error></WebSeriveResult>";
                    }
                    else if (UEold_sCode && !UEnew_sCode)
                    {
                        // For an online old card the service is told first. Only when it reports
                        // no error does changeCard record the change locally with both IDs and
                        // both codes.
                        resultUE = SCHandUE.DealMethodUE(UEConnectType, "6", queryDecryptXml, old_sCode, "", ref ErrString, ref UEcardstatus);
                        if (ErrString != "")
                        {
                            returnValue = ErrString;
                        }
                        else
                        {
                            SCHandUE.changeCard(queryDecryptXml, fchrStoredCardID, fchrStoredCardNewID, new_sCode, old_sCode);
                            returnValue = "<WebSeriveResult></WebSeriveResult>";
                        }
                    }
                    else
                    {
                        // When both cards are local, fchrStoredCardNewID is replaced by the
                        // request's fchrStoredCardNewID filter, so the ID found by isCustomedCard
                        // only served the checks above; the old card ID still comes from
                        // isCustomedCard.
                        connectstring = DatabaseUtility.GetBackConnectionString();
                        string fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                        fchrStoredCardNewID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardNewID");
                        string fchrChangeType = this.GetQueryFieldValue(queryDecryptXml, "fchrChangeType");
                        string fchrVIPClassID = this.GetQueryFieldValue(queryDecryptXml, "fchrVIPClassID");
                        string fchrOperator = this.GetQueryFieldValue(queryDecryptXml, "fchrOperator");
                        string flotRealAmount = this.GetQueryFieldValue(queryDecryptXml, "flotRealAmount");
                        string sParameter = string.Format(@"<Param fchrStoredCardID='{0}' fchrStoredCardNewID='{1}' fchrChangeType='{2}' fchrVIPClassID='{3}' strOperator='{4}' fchrStoreDefineID='{5}' flotRealAmount='{6}'  Language='{7}'/>",
                                                      fchrStoredCardID, fchrStoredCardNewID, fchrChangeType, fchrVIPClassID, fchrOperator, fchrStoreDefineID, flotRealAmount, this.languageType);
                        U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                        object strRets = "";
                        StoredCard.SetCardChange(connectstring, sParameter, ref strRets, ref Errdesc);
                        if (Errdesc.ToString() != "")
                        {
                            returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                        }
                        else
                        {
                            resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strRets.ToString()));
                            returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                        }
                    }
                }
            }
            else if (sType == "7")  //模糊查询卡档案
            {
                Tracer.WriteLine("模糊查询字符串：");
                // Code 7, fuzzy search. GetStoredCardInfoS queries local cards and then asks the
                // online service with the same filters.
                resultXml = this.GetStoredCardInfoS(UEConnectType, queryDecryptXml);
                returnValue = resultXml;
            }
            else if (sType == "8")  //撤销储值卡
            {
                Tracer.WriteLine("撤销储值卡操作：");
                // Code 8, cancelling a card payment identified by fchrGatheringVouchDetailID. The
                // local cancellation runs first, and the online call, which receives the gathering
                // line ID in the card-code position, is reached only when the local one reports no
                // error. Success is an empty string.
                string fchrGatheringVouchDetailID = this.GetQueryFieldValue(queryDecryptXml, "fchrGatheringVouchDetailID");
                connectstring = DatabaseUtility.GetBackConnectionString();

                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                StoredCard.SetAbortCardAmount(connectstring, queryDecryptXml, ref Errdesc);
                if (Errdesc.ToString() != "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                }
                else
                {
                    resultUE = SCHandUE.DealMethodUE(UEConnectType, "8", queryDecryptXml, fchrGatheringVouchDetailID, "", ref ErrString, ref UEcardstatus);
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                    }
                    else
                    {
                        returnValue = "";
                    }
                }
            }
            else if (sType == "9")  //校验储值卡密码
            {
                // Code 9, password check, which reads the card from fchrStoredCardCode rather than
                // fchrStoredCode. Success is an empty string; failure is either raw text from the
                // online service or an envelope built from CheckCardPW's error.
                string fchrStoredCardCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardCode");
                string fchrType = this.GetQueryFieldValue(queryDecryptXml, "fchrType");
                Tracer.WriteLine("密码校验字符串：");

                sCode = fchrStoredCardCode;
                if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                {
                    if (fchrType == "2")//优易联不校验新建卡号的密码
                    {
                        returnValue = "";
                        return returnValue;
                    }
                    // Only ErrString matters here; the online return value is discarded.
                    SCHandUE.DealMethodUE(UEConnectType, "9", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                    }
                    else
                    {
                        returnValue = "";
                    }


                }
                else
                {
                    string fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                    string fchrPassword = this.GetQueryFieldValue(queryDecryptXml, "fchrPassword");
                    // The plain password is encrypted with EncryptCardPassword before it enters
                    // the Param. The trace line then replaces the encrypted attribute value with
                    // asterisks.
                    fchrPassword = DESCryptoServiceHelper.EncryptCardPassword(fchrPassword);
                    // When the fchrType filter is absent, GetQueryFieldValue gives null, no check
                    // runs and the branch reports success.
                    if (fchrType != null)
                    {
                        U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                        object Error = "";
                        string sParameter = @"<Param fchrStoreDefineID='{0}' fchrStoredCardCode='{1}' fchrPassword='{2}' fchrType='{3}'  Language='{4}'/>";
                        sParameter = string.Format(sParameter, fchrStoreDefineID, fchrStoredCardCode, fchrPassword, fchrType, this.languageType);
                        Tracer.WriteLine("密码校验字符串：" + sParameter.Replace("fchrPassword='" + fchrPassword + "'", "fchrPassword='******'"));
                        StoredCard.CheckCardPW(DatabaseUtility.GetBackConnectionString(), sParameter, ref Error);
                        if (!string.IsNullOrEmpty(Error.ToString()))
                        {
                            returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Error.ToString())) + "</Error></WebSeriveResult>";
                            return returnValue;
                        }
                    }
                    returnValue = "";
                }

            }
            else if (sType == "10")  //修改密码
            {
                Tracer.WriteLine("修改密码：");
                // Code 10, password change. On the local path the new password is encrypted the
                // same way as in the check before SetCardPW receives it.
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardCode");
                if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                {
                    SCHandUE.DealMethodUE(UEConnectType, "10", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                    }
                    else
                    {
                        returnValue = "<WebSeriveResult></WebSeriveResult>";
                    }
                }
                else
                {
                    connectstring = DatabaseUtility.GetBackConnectionString();
                    string fchrStoredCardCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardCode");
                    string fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                    string fchrPassword = this.GetQueryFieldValue(queryDecryptXml, "fchrPassword");
                    string fchrOperator = this.GetQueryFieldValue(queryDecryptXml, "fchrOperator");
                    fchrPassword = DESCryptoServiceHelper.EncryptCardPassword(fchrPassword);
                    string sParameter = @"<Param fchrStoredCardCode='{0}' fchrStoreDefineID='{1}' fchrPassword='{2}' fchrOperator='{3}'  Language='{4}'/>";
                    sParameter = string.Format(sParameter, fchrStoredCardCode, fchrStoreDefineID, fchrPassword, fchrOperator, this.languageType);
                    U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                    // strRets is not passed to SetCardPW, so a successful change returns an
                    // envelope whose body is the Base64 of an empty string, that is, an empty
                    // body.
                    object strRets = "";
                    StoredCard.SetCardPW(connectstring, sParameter, ref Errdesc);
                    if (Errdesc.ToString() != "")
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                    }
                    else
                    {
                        resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strRets.ToString()));
                        returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                    }
                }
            }
            else if (sType == "11")  //修改客户资料
            {
                // Code 11, customer details update, which runs locally with no online routing. The
                // memo comes from the fchrMemo filter, and the full Param, name and phone
                // included, is written to the trace; as in code 10, the success body is empty.
                connectstring = DatabaseUtility.GetBackConnectionString();
                string fchrStoredCardCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardCode");
                string fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");
                string fchrOperator = this.GetQueryFieldValue(queryDecryptXml, "fchrOperator");
                string fchrCustomerName = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
                string fchrCustomerCode = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerCode");
                string fchrCustomerMemo = this.GetQueryFieldValue(queryDecryptXml, "fchrMemo");
                string fchrCustomerPhone = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");

                string sParameter = @"<Param fchrStoredCardCode='{0}' fchrStoreDefineID='{1}' fchrOperator='{2}' fchrCustomerName='{3}' fchrCustomerPhone ='{4}' fchrCustomerCode ='{5}' fchrMemo='{6}'  Language='{7}'/>";
                sParameter = string.Format(sParameter, fchrStoredCardCode, fchrStoreDefineID, fchrOperator,
                                             fchrCustomerName, fchrCustomerPhone, fchrCustomerCode, fchrCustomerMemo, this.languageType);
                Tracer.WriteLine("修改客户资料：" + sParameter);
                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                object strRets = "";
                StoredCard.SetCardInfo(connectstring, sParameter, ref Errdesc);
                if (Errdesc.ToString() != "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                }
                else
                {
                    resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strRets.ToString()));
                    returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                }

            }
            else if (sType == "12")  //查询卡档案列表
            {
                // Code 12, list of issued cards. The query keeps cards with no fchrSCID that are
                // neither unused nor stopped. Two inner setting joins add the account's
                // AllowUseStoredCardOffLine value and its MoneyDecimalDigits value as MoneyPB, so
                // an account lacking either setting row drops out.
                Tracer.WriteLine("查询卡档案列表字符串：");

                connectstring = DatabaseUtility.GetBackConnectionString();
                string fchrAccountID = this.GetQueryFieldValue(queryDecryptXml, "fchrAccountID");
                string fchrCode = this.GetQueryFieldValue(queryDecryptXml, "fchrCode");
                string fchrCodeStart = this.GetQueryFieldValue(queryDecryptXml, "fchrCodeStart");
                string fchrCodeEnd = this.GetQueryFieldValue(queryDecryptXml, "fchrCodeEnd");

                string sqlAll = @"SELECT StoredCard.fchrStoredCardCode,StoredCard.flotAmount,fchrPassword,setting.fchrValue,st.fchrvalue as MoneyPB FROM StoredCard WITH(NOLOCK) "
                               + "inner join setting on setting.fchrAccountID = StoredCard.fchrAccountID and setting.fchrParamterCode ='AllowUseStoredCardOffLine' "
                               + "inner join setting st on st.fchrAccountID = StoredCard.fchrAccountID and st.fchrParamterCode ='MoneyDecimalDigits' "
                               + "WHERE StoredCard.fchrSCID IS NULL AND StoredCard.fbitNoused = 0 AND StoredCard.fbitIsstop = 0 ";
                // Each filter is optional and narrows the list. The start and end bounds are
                // inclusive text comparisons, so the range "A100" to "A199" also admits "A1000",
                // because text is ordered character by character.
                if (!string.IsNullOrEmpty(fchrAccountID))
                {
                    sqlAll += " AND StoredCard.fchrAccountID = '" + EscapeSqlValue(fchrAccountID) + "'";
                }
                if (!string.IsNullOrEmpty(fchrCode))
                {
                    sqlAll += " AND StoredCard.fchrStoredCardCode = '" + EscapeSqlValue(fchrCode) + "'";
                }
                if (!string.IsNullOrEmpty(fchrCodeStart))
                {
                    sqlAll += " AND StoredCard.fchrStoredCardCode >= '" + EscapeSqlValue(fchrCodeStart) + "'";
                }
                if (!string.IsNullOrEmpty(fchrCodeEnd))
                {
                    sqlAll += " AND StoredCard.fchrStoredCardCode <= '" + EscapeSqlValue(fchrCodeEnd) + "'";
                }

                sqlAll += " ORDER BY StoredCard.fchrStoredCardCode ";
                // Runs on the back-office connection and returns the encoded DataSet without an
                // error envelope, even when it holds no rows.
                DataSet dsQuery = DatabaseUtility.ExecuteDataSet(connectstring, sqlAll);
                resultXml = NetworkUtility.EncodeDataSet(dsQuery);
                returnValue = resultXml;
            }
            else if (sType == "13")  //制卡
            {
                // Code 13 binds a physical card ID (fchrSCID and fchrSCCode) for the account
                // through setSCID, and the component's strRets is returned Base64-encoded.
                Tracer.WriteLine("制卡字符串：");
                connectstring = DatabaseUtility.GetBackConnectionString();
                string fchrAccountID = this.GetQueryFieldValue(queryDecryptXml, "fchrAccountID");
                string fchrOperator = this.GetQueryFieldValue(queryDecryptXml, "fchrOperator");
                string fchrSCCode = this.GetQueryFieldValue(queryDecryptXml, "fchrSCCode");
                string fchrSCID = this.GetQueryFieldValue(queryDecryptXml, "fchrSCID");

                string sParameter = @"<Param fchrAccountID='{0}' fchrOperator='{1}' fchrSCCode='{2}' fchrSCID='{3}'  Language='{4}'/>";
                sParameter = string.Format(sParameter, fchrAccountID, fchrOperator, fchrSCCode, fchrSCID, this.languageType);
                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                object strRets = "";
                StoredCard.setSCID(connectstring, sParameter, ref strRets, ref Errdesc);
                if (Errdesc.ToString() != "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                }
                else
                {
                    resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strRets.ToString()));
                    returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                }

            }
            else if (sType == "14")  //储值卡离线消费后在线校验
            {

                // Code 14, upload of consumption made offline: setCardReceipts receives the whole
                // query. Success is an empty string; an error is both traced and returned.
                Tracer.WriteLine("储值卡离线消费后在线提交：");
                connectstring = DatabaseUtility.GetBackConnectionString();
                U860RM_Public.U860RM_Public.ClsStoredCard StoredCard = new U860RM_Public.U860RM_Public.ClsStoredCard();
                StoredCard.setCardReceipts(connectstring, queryDecryptXml, ref Errdesc);
                if (Errdesc.ToString() != "")
                {
                    Tracer.WriteLine("储值卡离线消费后在线返回：" + Errdesc);
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                }
                else
                {
                    returnValue = "";
                }
            }
            else if (sType == "15")
            {
                // Code 15 lists this store's unprocessed card exceptions; the whole query is
                // traced first.
                Tracer.WriteLine("查询储值卡异常记录：" + queryDecryptXml);
                resultXml = this.GetStoredCarException(queryDecryptXml);
                returnValue = resultXml;
            }
            else if (sType == "16")
            {
                // Code 16 marks one exception handled through SetStoredCarException, which returns
                // an empty string on success.
                Tracer.WriteLine("设置储值卡异常记录：" + queryDecryptXml);
                resultXml = this.SetStoredCarException(queryDecryptXml);
                returnValue = resultXml;
            }
            else if (sType == "17")  //储值卡充值并销售
            {
                // Code 17, recharge combined with a sale. Each data element is routed by its card
                // and, for online cards, by the element's own fintType filter.
                Tracer.WriteLine("储值卡充值并销售：" + queryDecryptXml);
                doc.LoadXml(queryDecryptXml);
                XmlNodeList allDataNodes = doc.DocumentElement.SelectNodes("data");
                string ueCard = "<Root>";
                string nomCards = "<Root>";
                string nomCard = "<Root>";
                connectstring = DatabaseUtility.GetBackConnectionString();
                U860RM_Public.U860RM_Public.ClsStoredCard StoredCards = new U860RM_Public.U860RM_Public.ClsStoredCard();
                foreach (XmlNode dtNode in allDataNodes)
                {
                    sCode = this.GetQueryFieldValue(dtNode.InnerXml, "fchrStoredCode");
                    storeDefineID = this.GetQueryFieldValue(dtNode.InnerXml, "fchrStoreDefineID");
                    string fintType = "";
                    // Online elements with fintType "1" join the online recharge batch. Those with
                    // "2" or "3" join nomCards, which, despite its name, is also sent online, with
                    // operation "2". An online element with any other fintType goes into no batch,
                    // and local elements are wrapped in a data element for saleOperator.
                    if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                    {
                        fintType =  this.GetQueryFieldValue(dtNode.InnerXml, "fintType");
                        if (fintType == "1")
                        {
                            ueCard += "" + dtNode.InnerXml;
                        }

                        if (fintType == "2" || fintType == "3")
                        {
                            nomCards += "" + dtNode.InnerXml;
                        }
                        
                    }
                    else
                    {
                        nomCard += "<data>" + dtNode.InnerXml + "</data>";
                    }
                }
                ueCard += "</Root>";
                nomCard += "</Root>";
                nomCards += "</Root>";
                //在线
                if (ueCard != "<Root></Root>")
                {
                    // The online recharge batch runs before the online "2" batch, and an error
                    // from either returns the raw text at once.
                    Tracer.WriteLine("SCHandUE.DealMethodUE 1 start："+"["+sCode+"]");
                    SCHandUE.DealMethodUE(UEConnectType, "1", ueCard, "", "", ref ErrString, ref UEcardstatus);
                    Tracer.WriteLine("SCHandUE.DealMethodUE 1 end："+"["+sCode+"]");
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                        return returnValue;
                    }

                }
                //在线
                if (nomCards != "<Root></Root>")
                {
                    Tracer.WriteLine("SCHandUE.DealMethodUE 2 start："+"["+sCode+"]");
                    SCHandUE.DealMethodUE(UEConnectType, "2", nomCards, "", "", ref ErrString, ref UEcardstatus);
                    Tracer.WriteLine("SCHandUE.DealMethodUE 2 end："+"["+sCode+"]");
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                        return returnValue;
                    }

                }
                // The local sale runs last. Unlike the online batches, its component output is
                // returned as the payload, and an empty output counts as a failure.
                if (nomCard != "<Root></Root>")
                {
                    Tracer.WriteLine("cssc.saleOperator start："+"["+sCode+"]" +nomCard);
                    resultXml = StoredCards.saleOperator(connectstring, nomCard, ref Errdesc).ToString();
                    Tracer.WriteLine("cssc.saleOperator end："+"["+sCode+"]" +resultXml);
                    if (Errdesc.ToString() != "")
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                    }
                    else if (resultXml == "")
                    {
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("组件返回值异常")) + "</Error></WebSeriveResult>";
                    }
                    else
                    {
                        resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(resultXml));
                        returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                    }
                }
                else
                {
                    // With no local elements the reply is an empty success envelope, even when
                    // online batches ran.
                    returnValue = "<WebSeriveResult></WebSeriveResult>";
                }
            }
            else if (sType == "19")  //储值卡赠送并销售
            {
                // Code 19, gift credit with a sale. Online cards use operation "22", the same
                // operation as binding. When the status comes back "1" or "2", updateCardInfo
                // updates the local card from the query before ErrString is looked at, so that
                // update happens even when an error text is then returned.
                Tracer.WriteLine("储值卡赠送：");
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                connectstring = DatabaseUtility.GetBackConnectionString();
                U860RM_Public.U860RM_Public.ClsStoredCard StoredCards = new U860RM_Public.U860RM_Public.ClsStoredCard();
                if (UEConnectType != "1" && SCHandUE.isUECard(sCode))
                {
                    SCHandUE.DealMethodUE(UEConnectType, "22", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);
                    if (UEcardstatus == "2" || UEcardstatus == "1")
                    {
                        SCHandUE.updateCardInfo(sCode, queryDecryptXml);
                    }
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                    }
                    else
                    {//还要保存在线日志
                        string fchrMainID = StoredCards.saleOperatorlog(connectstring, queryDecryptXml, ref Errdesc).ToString();
                        if (Errdesc.ToString() != "")
                        {
                            returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                        }
                        else
                        {
                            returnValue = "<WebSeriveResult></WebSeriveResult>";
                        }
                    }
                    return returnValue;
                }

                Tracer.WriteLine("储值卡赠送字符串：" + queryDecryptXml);
                // A local gift goes through saleOperator with the whole query. Unlike code 17, an
                // empty component return comes back as an empty payload rather than as an error.
                resultXml = StoredCards.saleOperator(connectstring, queryDecryptXml, ref Errdesc).ToString();

                if (Errdesc.ToString() != "")
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Errdesc.ToString())) + "</Error></WebSeriveResult>";
                }
                else
                {
                    resultXml = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(resultXml));
                    returnValue = "<WebSeriveResult>" + resultXml + "</WebSeriveResult>";
                }
            }
            else if (sType == "20")  // 同时取多个卡档案信息
            {
                // Code 20, several cards at once. GetStoredCardsInfo returns one row per requested
                // code, each with its own error column.
                Tracer.WriteLine("多卡查询：");
                resultXml = this.GetStoredCardsInfo(queryDecryptXml);
                returnValue = resultXml;
            }
            else if (sType == "21")  //通过vip会员ID查询卡档案
            {
                // Code 21 finds a member's cards through fchrVipConsumerID, joining vipcards to
                // StoredCard and keeping cards that are neither unused nor stopped. Without a
                // member ID nothing is queried, and the branch returns resultXml unchanged, which
                // is the empty string GetResult passed in.
                Tracer.WriteLine("通过会员查询卡档案列表字符串：" + queryDecryptXml);
                connectstring = DatabaseUtility.GetBackConnectionString();
                string fchrVipConsumerID = this.GetQueryFieldValue(queryDecryptXml, "fchrVipConsumerID");
                string VipConsumerPhone = "";
                string VipConsumerName = "";

                string VipConsumer = "select fchrCustomerName,fchrCustomerPhone,fchrCustomerCode,fchrStoredCardCode,flotAmount,fchrMemo from vipcards  with(nolock) inner join StoredCard with(nolock) on vipcards.fchrStoredCardID = StoredCard.fchrStoredCardID  where  StoredCard.fbitNoused = 0 and StoredCard.fbitIsStop<>'1'";
                if (!string.IsNullOrEmpty(fchrVipConsumerID))
                {
                    VipConsumer = VipConsumer + "  and vipcards.fchrvipconsumerid ='" + EscapeSqlValue(fchrVipConsumerID) + "'";

                    //优易联优购付款码也需要展示优易联卡信息。
                   DataSet dsStoreCard = DatabaseUtility.ExecuteDataSet(connectstring, VipConsumer);
                    VipConsumerPhone = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
                    VipConsumerName = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
                    //只有优易联客户才进行调用
                    if (SCHandUE.isueueUECustomed(fchrVipConsumerID) && VipConsumerPhone != "")
                    {
                         // The online service is asked only for members that isueueUECustomed
                         // accepts and only when a phone is supplied. The phone doubles as the
                         // card code, both in the call and in the JSON, and name and phone are
                         // written into the JSON exactly as received.
                         string jsonstr = "{\"checkpwd\":\"2\",\"cname\":\""
                                   + VipConsumerName + "\",\"cphone\":\""
                                   + VipConsumerPhone + "\",\"pwd\":\"\",\"cardcode\":\"" + VipConsumerPhone + "\"}";
                        // Any exception from the online lookup or the merge is swallowed, so the
                        // local card list is still returned. An ErrString reported without an
                        // exception is returned raw instead.
                        try
                        {
                            resultUE = SCHandUE.DealMethodUE(UEConnectType, "0", queryDecryptXml, VipConsumerPhone, jsonstr, ref ErrString, ref UEcardstatus);
                            if (ErrString != "")
                            {
                                resultXml = ErrString;
                                return resultXml;
                            }
                            else
                            if (resultUE != "")
                            {
                                // CombineStoreCardInfo merges the online answer into the local
                                // DataSet before it is encoded.
                                dsStoreCard = SCHandUE.CombineStoreCardInfo(UEConnectType, VipConsumerPhone, dsStoreCard, resultUE);
                            }
                        }
                        catch
                        {
                        
                        }
                    }
                    resultXml = NetworkUtility.EncodeDataSet(dsStoreCard);
                }
                returnValue = resultXml;
            }
            else if (sType == "22")   //绑定优易联会员
            {
                // Code 22, binding a card to the online service. JustStoreCardInfo returns an
                // empty string when the card may be bound; otherwise it returns the refusal text,
                // which becomes the error envelope.
                Tracer.WriteLine("储值卡绑定u易联字符串：" + queryDecryptXml);
                string fchrStoredCardCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardCode");
                string strs = SCHandUE.JustStoreCardInfo(fchrStoredCardCode);
                if (strs == "")
                {
                    SCHandUE.DealMethodUE(UEConnectType, "22", queryDecryptXml, fchrStoredCardCode, "", ref ErrString, ref UEcardstatus);
                    if (ErrString != "")
                    {
                        returnValue = ErrString;
                        return returnValue;
                    }
                    else
                    {
                        // After the online bind succeeds, updateCardInfo updates the local card
                        // row from the query.
                        SCHandUE.updateCardInfo(fchrStoredCardCode, queryDecryptXml);
                        returnValue = "<WebSeriveResult></WebSeriveResult>";
                        return returnValue;
                    }
                }
                else
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strs)) + "</Error></WebSeriveResult>";
                    return returnValue;
                }
            }
            else if (sType == "23")  //付款码付款
            {
                // Code 23, payment by scanned code, is sent online whatever the connect type.
                // getStoreCardInfobyscancode turns the answer into a card DataSet, and null yields
                // an unlocalised not-found message containing the scanned code.
                Tracer.WriteLine("付款码付款：");
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                resultUE = SCHandUE.DealMethodUE(UEConnectType, "23", queryDecryptXml, sCode, "", ref ErrString, ref UEcardstatus);
                if (ErrString != "")
                {
                    returnValue = ErrString;
                }
                else
                {
                    DataSet dsStoreCard = SCHandUE.getStoreCardInfobyscancode(UEConnectType, sCode, resultUE);
                    if (dsStoreCard != null)
                    {
                        resultXml = NetworkUtility.EncodeDataSet(dsStoreCard);
                    }
                    else
                    {
                        ErrString = "您无权查看" + sCode + "的信息或者付款码不存在";
                        returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString)) + "</Error></WebSeriveResult>";
                        return returnValue;
                    }
                    returnValue = resultXml;
                }
            }
            else if (sType == "25")  //扫描或输入付款条码判断扣款是否成功
            {
                // Code 25, confirming a deduction. An error is returned only for a card isUECard
                // does not recognise and only when storedCardChangeOk returns true for the
                // gathering line; every other case, any online card included, gets an empty
                // success envelope.
                Tracer.WriteLine("通过收款ID查询储值卡是否扣款成功：");
                sCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");
                string fchrGatheringVouchDetailID = this.GetQueryFieldValue(queryDecryptXml, "fchrGatheringVouchDetailID");
                if (!SCHandUE.isUECard(sCode) && SCHandUE.storedCardChangeOk(fchrGatheringVouchDetailID))
                {
                    returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("后台找不到扣款记录，扣款不成功")) + "</Error></WebSeriveResult>";
                }
                else
                {
                    returnValue = "<WebSeriveResult></WebSeriveResult>";
                }

            }
            else
            {
                // Codes not listed above, 18 and 24 among them, get an empty string.
                returnValue = "";
            }
        }
        catch (Exception ex)
        {
            // Any exception thrown inside the branches ends here: its message is logged and
            // returned Base64-encoded in an error envelope.
            Logger.WriteLine(ex.Message);
            returnValue = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return returnValue;
    }


    /// <summary>
    /// 获取卡档案信息
    /// </summary>
    /// <param name="queryDecryptXml">查询条件</param>
    /// <returns> 获取卡档案信息</returns>
    private string GetStoredCardInfo(string queryDecryptXml)
    {
        // Local single-card lookup behind code 0, run in four stages: an optional password check;
        // a visibility query asking whether the card's account organisations include the
        // requesting store; a detail query by card code; and checks on the first detail row for
        // store applicability, stop flag and physical card ID. Each failure returns an error
        // envelope built as prefix + card code + suffix, and success returns the encoded detail
        // DataSet.
        var fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");       //门店档案ID
        var fchrStoredCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");            //储值卡编码
        string fchrSCID = null;
        string ret;

        string fchrCustomerName = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
        string fchrCustomerPhone = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
        // The fchrPassword filter is read into fchrSCID and encrypted before the password check,
        // while the physical card ID sent with the query goes into fchrCardID.
        fchrSCID = this.GetQueryFieldValue(queryDecryptXml, "fchrPassword");
        string fchrType = this.GetQueryFieldValue(queryDecryptXml, "fchrType");
        string fchrCardID = this.GetQueryFieldValue(queryDecryptXml, "fchrSCID");
        // checkSCID defaults to true. Convert.ToBoolean accepts "true" or "false" in any letter
        // case, and any other text throws, which the catch below turns into an error envelope.
        string checkSCID = this.GetQueryFieldValue(queryDecryptXml, "checkSCID");   //默认为true
        bool b_checkSCID = true;

        string queryStr;

        try
        {
            if (!string.IsNullOrEmpty(checkSCID))
            {
                b_checkSCID = Convert.ToBoolean(checkSCID);
            }

            // The password is checked whenever the fchrType filter exists, even with an empty
            // value. CheckCardPW writes its failure text into strOK, and any text there ends the
            // lookup.
            if (fchrType != null)
            {
                U860RM_Public.U860RM_Public.ClsStoredCard ClsSC = new U860RM_Public.U860RM_Public.ClsStoredCard();
                Object strOK = "";
                string sInXml = "";
                sInXml = @"<Param fchrStoreDefineID='{0}' fchrStoredCardCode='{1}' fchrPassword='{2}' fchrType='{3}'  Language='{4}'/>";
                fchrSCID = DESCryptoServiceHelper.EncryptCardPassword(fchrSCID);
                sInXml = string.Format(sInXml, fchrStoreDefineID, fchrStoredCode, fchrSCID, fchrType, this.languageType);
                Tracer.WriteLine("密码校验字符串：" + sInXml.Replace("fchrPassword='" + fchrSCID + "'", "fchrPassword='******'"));
                ClsSC.CheckCardPW(DatabaseUtility.GetBackConnectionString(), sInXml, ref strOK);
                if (!string.IsNullOrEmpty(strOK.ToString()))
                {
                    ret = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strOK.ToString())) + "</Error></WebSeriveResult>";

                    return ret;
                }
            }


            // Visibility query. The inner part finds the accounts of organisations linked to
            // matching active non-online cards; the outer part returns a row only if the
            // requesting store belongs to one of those accounts. Code, customer name and phone
            // each narrow the inner part when given.
            var sql = "select fchrStoreDefineID from storedefine WITH(NOLOCK) where fchrAccountID in (select a.fchrAccountID from storedcardOrg a WITH(NOLOCK) inner join storedcard b WITH(NOLOCK) on a.fchrStoredCardID = b.fchrStoredCardID where fbitUE =0 and fbitNoused = 0  ";

            if (fchrStoredCode != "")
            {
                sql += " and  fchrStoredCardCode='" + EscapeSqlValue(fchrStoredCode) + "'";
            }
            if (!string.IsNullOrEmpty(fchrCustomerName))
            {
                sql += " and  fchrCustomerName='" + EscapeSqlValue(fchrCustomerName) + "'";
            }
            if (!string.IsNullOrEmpty(fchrCustomerPhone))
            {
                sql += " and  fchrCustomerPhone='" + EscapeSqlValue(fchrCustomerPhone) + "'";
            }

            sql += ") and fchrStoreDefineID ='" + EscapeSqlValue(fchrStoreDefineID) + "' ";

            // Uses the ExecuteDataSet overload that takes no connection string, unlike the
            // component calls in DealMethod.
            dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
            string ErrString = "";
            string storecardmess = "";
            if (dsStoredCard != null && dsStoredCard.Tables.Count > 0)
            {
                DataTable dt = dsStoredCard.Tables[0];
                // Zero rows means the card is either absent or not visible to this store, and both
                // cases get the same message.
                if (dt.Rows.Count == 0)
                {
                    ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_NOCONTRCARD");
                    if (string.IsNullOrEmpty(ErrString))
                    {
                        ErrString = "您无权查看卡号";
                    }
                    storecardmess = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_RCARDNOINFO");
                    if (string.IsNullOrEmpty(storecardmess))
                    {
                        storecardmess = "的信息或者卡号不存在";
                    }
                    ret = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + fchrStoredCode + storecardmess)) + "</Error></WebSeriveResult>";

                    return ret;
                }
                // Detail query by code alone, for active cards with fbitUE 0, joined to their item
                // in the same account. It renames columns for the client (flotDiscount as
                // flotDisAmount, fintState as fbitSaled), adds a constant 0 as fNoPasswordLimit
                // and turns a null store list into an empty string.
                queryStr = @"select s.fchrStoredCardID,s.fchrStoredCardCode,s.fchrItemID,s.flotAmount,s.fchrCustomerName,s.fchrCustomerPhone,s.fchrCustomerCode,s.fdtmCreatedDate,i.fchrItemCode,s.fbitIsStop,i.fchrItemName" +
                             ",s.fdtmInvalidDate,s.fchrMemo,s.fchrSCID,s.flotDiscount as flotDisAmount,s.fintState as fbitSaled,s.fchrPassWord,s.fbitUE ,0 as fNoPasswordLimit,"
                             + "isnull(s.fchrStoreDefineIDs,'') as fchrStoreDefineIDs from storedcard s WITH(NOLOCK) " +
                             " inner join item i WITH(NOLOCK) on s.fchrItemID=i.fchrItemID and s.fchrAccountID=i.fchrAccountID " +
                             " where s.fbitUE=0 and s.fbitNoused = 0 and s.fchrStoredCardCode='{0}'";
                queryStr = String.Format(queryStr, EscapeSqlValue(fchrStoredCode));
                dsStoredCard = DatabaseUtility.ExecuteDataSet(queryStr);
                if (dsStoredCard != null)
                {
                    // The checks below read only the first row. With no row at all, the empty
                    // result is encoded and returned as success.
                    if (dsStoredCard.Tables.Count > 0 && dsStoredCard.Tables[0].Rows.Count > 0)
                    {
                        ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STORECODE");
                        if (string.IsNullOrEmpty(ErrString))
                        {
                            ErrString = "储值卡";
                        }

                        if (dsStoredCard.Tables[0].Rows[0]["fchrStoreDefineIDs"] != null)
                        {
                            string sStoreIDS = dsStoredCard.Tables[0].Rows[0]["fchrStoreDefineIDs"].ToString();
                            // A non-empty fchrStoreDefineIDs limits the card to the listed stores,
                            // and CheckStoredCardApply decides. This refusal text is not
                            // localised.
                            if (sStoreIDS != "" && !this.CheckStoredCardApply(dsStoredCard.Tables[0].Rows[0]["fchrStoredCardID"].ToString(), fchrStoreDefineID, sStoreIDS))
                            {
                                storecardmess = "不适用该门店，请与系统管理员联系！";
                                ret = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + fchrStoredCode + storecardmess)) + "</Error></WebSeriveResult>";

                                return ret;
                            }
                        }
                        var isstop = dsStoredCard.Tables[0].Rows[0]["fbitIsStop"].ToString();
                        // fbitIsStop may arrive as "1" or as a boolean rendered "True", so both
                        // forms count as stopped.
                        if (isstop == "1" || isstop.ToLower() == "true")
                        {
                            storecardmess = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STOREISSTOP");
                            if (string.IsNullOrEmpty(storecardmess))
                            {
                                storecardmess = "已经停用";
                            }
                            ret = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + fchrStoredCode + storecardmess)) + "</Error></WebSeriveResult>";
                            return ret;
                        }
                        // Physical-card rule, applied only when the card has a non-blank fchrSCID.
                        // With no fchrSCID in the query the lookup fails unless checkSCID is
                        // false. With one, it must equal the stored ID after the stored side is
                        // trimmed, case-sensitively: stored " C9 " and query "C9" pass, query "c9"
                        // fails.
                        if (dsStoredCard.Tables[0].Rows[0]["fchrSCID"].ToString().Trim().Length > 0)
                        {
                            if (string.IsNullOrEmpty(fchrCardID))//是不是勾选卡片ID
                            {
                                if (b_checkSCID)
                                {
                                    storecardmess = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STOREEXISTS");
                                    if (string.IsNullOrEmpty(storecardmess))
                                    {
                                        storecardmess = "存在对应的实物卡,请刷卡！";
                                    }
                                    ret = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + fchrStoredCode + storecardmess)) + "</Error></WebSeriveResult>";
                                    return ret;
                                }
                            }
                            else
                            {
                                if (!string.IsNullOrEmpty(fchrCardID) && (dsStoredCard.Tables[0].Rows[0]["fchrSCID"].ToString().Trim()) != fchrCardID)
                                {
                                    storecardmess = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STOREDIFFERENS");
                                    if (string.IsNullOrEmpty(storecardmess))
                                    {
                                        storecardmess = "的信息与原始发卡信息不一致,请重新尝试刷卡或与系统管理员联系！";
                                    }
                                    ret = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + fchrStoredCode + storecardmess)) + "</Error></WebSeriveResult>";

                                    return ret;
                                }

                            }
                        }


                    }
                    var sWelSerResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                    ret = sWelSerResult;
                    return ret;
                }
                else
                {
                    // A null DataSet from the detail query returns an empty string rather than an
                    // envelope.
                    var sWelSerResult = "";
                    ret = sWelSerResult;
                    return ret;
                }
            }
            else
            {
                // A visibility query that yields no tables is treated the same as a card that is
                // not visible.
                ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_NOCONTRCARD");
                if (string.IsNullOrEmpty(ErrString))
                {
                    ErrString = "您无权查看卡号";
                }
                storecardmess = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_RCARDNOINFO");
                if (string.IsNullOrEmpty(storecardmess))
                {
                    storecardmess = "的信息或者卡号不存在";
                }
                var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString + fchrStoredCode + storecardmess)) + "</Error></WebSeriveResult>";
                ret = sWelSerResult;
                return ret;
            }
        }
        catch (Exception ex)
        {

            Logger.WriteLine(ex.Message);
            Tracer.WriteLine("StoredCardHandler.GetResult error:" + ex.ToString());
            var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            ret = sWelSerResult;
            return ret;
        }
    }

    /// <summary>
    /// Decides whether a card may be used at a store, and an empty store ID passes. A store list
    /// shorter than 1000 characters is searched as plain text, ignoring case: list "S01,S02" with
    /// store "s02" passes, store "S03" fails. From 1000 characters up, a StoredCardApply row for
    /// the card and store decides instead, and a null DataSet also passes.
    /// </summary>
    public bool CheckStoredCardApply(string sStoredCardID, string sStoreID, string sStoreIDS)
    {
        if (sStoreID == "")
        {
            return true;
        }

        if (sStoreIDS.Length < 1000)
        {
            if (sStoreIDS.ToLower().IndexOf(sStoreID.ToLower()) < 0)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        else
        {
            string sSql = "select fchrStoredCardID from StoredCardApply with(nolock) where fchrStoredCardID ='" + EscapeSqlValue(sStoredCardID)
                + "'  and fchrStoreDefineID = '" + EscapeSqlValue(sStoreID) + "' ";
            DataSet dst = DatabaseUtility.ExecuteDataSet(sSql);
            if (dst != null && dst.Tables[0].Rows.Count == 0)
            {
                return false;
            }
            return true;
        }
    }

    /// <summary>
    /// 获取卡档案信息 多卡
    /// </summary>
    /// <param name="queryDecryptXml">查询条件</param>
    /// <returns> 获取卡档案信息</returns>
    private string GetStoredCardsInfo(string queryDecryptXml)
    {

        string sql, ret;
        // SCardCode maps each lower-cased requested code to its pending error text. ListCode keeps
        // the lower-cased codes not yet found in the database, in request order and without
        // duplicates.
        Hashtable SCardCode = new Hashtable();
        System.Collections.ArrayList ListCode = new System.Collections.ArrayList();

        string fchrStoredCodeAlls = string.Empty;
        string[] vipConsumerIDs = null;
        var fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");       //门店档案ID
        var fchrStoredCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");            //储值卡编码
        string fchrCustomerName = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
        string fchrCustomerPhone = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
        string fchrSCID = this.GetQueryFieldValue(queryDecryptXml, "fchrPassword");
        string fchrType = this.GetQueryFieldValue(queryDecryptXml, "fchrType");
        string stin = "";
        string fchrSCIDS = "";

        int jj = 0;
        string queryStr;

        try
        {
            // Several codes arrive joined by '#', and text without '#' is treated as one code. For
            // example, "A1#b2#a1" gives the IN list 'A1','b2','a1', SCardCode keys a1 and b2, and
            // ListCode [a1, b2].
            if (fchrStoredCode.IndexOf("#") >= 0)
            {
                vipConsumerIDs = fchrStoredCode.Split('#');
            }

            if (vipConsumerIDs != null && vipConsumerIDs.Length > 1)
            {
                for (int i = 0; i < vipConsumerIDs.Length; i++)
                {
                    fchrStoredCodeAlls = fchrStoredCodeAlls + "'" + EscapeSqlValue(vipConsumerIDs[i]) + "'" + ",";
                    if (!SCardCode.Contains(vipConsumerIDs[i].ToLower()))
                    {
                        SCardCode.Add(vipConsumerIDs[i].ToLower(), "");
                        ListCode.Add(vipConsumerIDs[i].ToLower());
                    }
                }
                // Drops the trailing comma the loop leaves.
                fchrStoredCodeAlls = fchrStoredCodeAlls.Substring(0, fchrStoredCodeAlls.Length - 1);
            }
            else
            {
                fchrStoredCodeAlls = "'" + EscapeSqlValue(fchrStoredCode) + "'";
                if (!SCardCode.Contains(fchrStoredCode.ToLower()))
                {
                    SCardCode.Add(fchrStoredCode.ToLower(), "");
                    ListCode.Add(fchrStoredCode.ToLower());
                }
            }


            // The first statement stores the requesting store's account in @fchrAccountID. The
            // second left-joins each matching active non-online card to that account's
            // organisation link, so a null fchrStoredCardID in a row means the card exists but
            // this account may not see it.
            sql = @" declare @fchrAccountID VARCHAR(50) " + "SELECT @fchrAccountID=CAST( ISNULL(fchrAccountID,'00000000-0000-0000-0000-000000000000') as varchar(50)) from StoreDefine where fchrStoreDefineID='" + EscapeSqlValue(fchrStoreDefineID) + "' ";
            sql += "select  b.fchrStoredCardCode,b.fbitIsStop,a.fchrStoredCardID from storedcard  b WITH(NOLOCK) left join storedcardOrg a WITH(NOLOCK) " +
                " on a.fchrAccountID=@fchrAccountID " +
                " and  a.fchrStoredCardID = b.fchrStoredCardID where b.fbitNoused = 0 and fbitUE =0 ";

            // The code list is applied only when fchrStoredCode is not the empty string.
            if (fchrStoredCode != "")
            {
                sql += "  and  b.fchrStoredCardCode in (" + fchrStoredCodeAlls + ")";
            }
            if (!string.IsNullOrEmpty(fchrCustomerName))
            {
                sql += " and  b.fchrCustomerName='" + EscapeSqlValue(fchrCustomerName) + "'";
            }
            if (!string.IsNullOrEmpty(fchrCustomerPhone))
            {
                sql += " and  b.fchrCustomerPhone='" + EscapeSqlValue(fchrCustomerPhone) + "'";
            }


            dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
            string ErrString = "";
            if (dsStoredCard != null && dsStoredCard.Tables.Count > 0)
            {
                for (jj = 0; jj < dsStoredCard.Tables[0].Rows.Count; jj++)
                {
                    // Every code returned here leaves ListCode, whatever its state, matched
                    // case-insensitively through ToLower. Cards that are not visible get the
                    // no-permission text, and stopped cards get the stopped text.
                    stin = dsStoredCard.Tables[0].Rows[jj]["fchrStoredCardCode"].ToString();
                    ListCode.Remove(stin.ToLower());
                    if (dsStoredCard.Tables[0].Rows[jj]["fchrStoredCardID"] == DBNull.Value)
                    {
                        ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_NOCONTRCARD");
                        if (string.IsNullOrEmpty(ErrString))
                        {
                            ErrString = "您无权查看卡号";
                        }
                        SCardCode[stin.ToLower()] = ErrString;
                    }
                    else
                    {
                        fchrSCIDS = dsStoredCard.Tables[0].Rows[jj]["fbitIsStop"].ToString();
                        if (fchrSCIDS == "1" || fchrSCIDS.ToLower() == "true")
                        {
                            ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STOREISSTOP");
                            if (string.IsNullOrEmpty(ErrString))
                            {
                                ErrString = "已经停用";
                            }
                            SCardCode[stin.ToLower()] = ErrString;
                        }
                    }
                }

                // Detail rows for every requested code, regardless of visibility, which travels in
                // fchrError instead. fdtmInvalidDate comes back as yyyy-mm-dd text (style 121 cut
                // to 10 characters), the form haveInvalid expects; fbitSaled is 2 for cards whose
                // fintSource is null or 0, and fintState otherwise.
                queryStr = @"select s.fchrStoredCardID,isnull(s.fchrStoreDefineIDs,'') as fchrStoreDefineIDs,s.fchrStoredCardCode,s.fchrItemID,s.flotAmount,s.fchrCustomerName,s.fchrCustomerPhone,s.fchrCustomerCode,s.fdtmCreatedDate,i.fchrItemCode,s.fbitIsStop,i.fchrItemName" +
                           ",case when s.fdtmInvalidDate is null then null else CONVERT(varchar(10),s.fdtmInvalidDate,121) end as fdtmInvalidDate,s.fchrMemo,s.fchrSCID,s.flotDiscount as flotDisAmount,case when isnull(s.fintSource,0) =0 then  2   else s.fintState end as fbitSaled,s.fchrPassWord " +
                           ",'' as fchrError from storedcard s WITH(NOLOCK) " +
                           " inner join item i WITH(NOLOCK) on s.fchrItemID=i.fchrItemID and s.fchrAccountID=i.fchrAccountID " +
                           " where s.fbitNoused = 0 and s.fbitUE =0 and s.fchrStoredCardCode in (" + fchrStoredCodeAlls + ")";
                dsStoredCard = DatabaseUtility.ExecuteDataSet(queryStr);
                string sStoreIDS = "";
                if (dsStoredCard != null && dsStoredCard.Tables.Count > 0 && dsStoredCard.Tables[0].Rows.Count > 0)
                {
                    for (jj = 0; jj < dsStoredCard.Tables[0].Rows.Count; jj++)
                    {
                        stin = dsStoredCard.Tables[0].Rows[jj]["fchrStoredCardCode"].ToString();
                        // Copies the pending text from the first query; a code with no recorded
                        // problem has "" there.
                        dsStoredCard.Tables[0].Rows[jj]["fchrError"] = SCardCode[stin.ToLower()];

                        // An expired card gets the expiry text, which replaces any earlier message
                        // in fchrError.
                        if (dsStoredCard.Tables[0].Rows[jj]["fdtmInvalidDate"] != DBNull.Value)
                        {
                            var date = dsStoredCard.Tables[0].Rows[jj]["fdtmInvalidDate"].ToString();
                            if (!this.haveInvalid(date))
                            {
                                ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_ClsStoredCard_004");
                                if (string.IsNullOrEmpty(ErrString))
                                {
                                    ErrString = "储值卡已经超过了有效期！";
                                }
                                dsStoredCard.Tables[0].Rows[jj]["fchrError"] = ErrString;
                            }
                        }
                        sStoreIDS = dsStoredCard.Tables[0].Rows[jj]["fchrStoreDefineIDs"].ToString();
                        if (sStoreIDS != "" && !this.CheckStoredCardApply(dsStoredCard.Tables[0].Rows[jj]["fchrStoredCardID"].ToString(), fchrStoreDefineID, sStoreIDS))
                        {
                            ErrString += " 不适用该门店，请与系统管理员联系！";
                            dsStoredCard.Tables[0].Rows[jj]["fchrError"] = ErrString;
                        }
                    }
                }

                // Codes the first query never returned get a synthetic row holding only the
                // lower-cased code and the not-found text.
                if (ListCode.Count > 0)
                {
                    DataRow dr = null;
                    ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STORENOTEXISTS");
                    if (string.IsNullOrEmpty(ErrString))
                    {
                        ErrString = "您无权查看此卡信息或者卡号不存在";
                    }
                    for (jj = 0; jj < ListCode.Count; jj++)
                    {
                        dr = dsStoredCard.Tables[0].NewRow();
                        dr["fchrStoredCardCode"] = ListCode[jj].ToString();
                        dr["fchrError"] = ErrString;

                        dsStoredCard.Tables[0].Rows.Add(dr);
                    }
                }


                var sWelSerResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                ret = sWelSerResult;
                return ret;

            }
            else
            {
                ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STORENOTEXISTS");
                if (string.IsNullOrEmpty(ErrString))
                {
                    ErrString = "您无权查看此卡信息或者卡号不存在";
                }
                var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString)) + "</Error></WebSeriveResult>";
                ret = sWelSerResult;
                return ret;
            }
        }
        catch (Exception ex)
        {

            Logger.WriteLine(ex.Message);
            var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            ret = sWelSerResult;
            return ret;
        }
    }


    /// <summary>
    /// 是否在有效期内
    /// </summary>
    /// <param name="dateInvalid">有效期</param>
    /// <returns>在有效期内返回TRUE</returns>
    public bool haveInvalid(string dateInvalid)
    {
        Boolean ret;
        // An empty date counts as valid. Otherwise the text must be year-month-day separated by
        // '-', and year, month and day are compared with today's in that order; the first part
        // greater than today's returns true. A year above the current one returns true at once,
        // while a date equal to today passes none of the checks and returns false. Text in any
        // other form throws inside the try and also yields false.
        if (dateInvalid == "")
        {
            return true;
        }


        string de = dateInvalid;
        string[] aryVouchNo = de.Split('-');
        try
        {
            if (Convert.ToInt32(aryVouchNo[0]) - System.DateTime.Now.Year > 0)
            {
                ret = true;
                return ret;
            }
            if (Convert.ToInt32(aryVouchNo[1]) - System.DateTime.Now.Month > 0)
            {
                ret = true;
                return ret;
            }
            if (Convert.ToInt32(aryVouchNo[2]) - System.DateTime.Now.Day > 0)
            {
                ret = true;
                return ret;
            }
        }
        catch (Exception)
        {

        }

        ret = false;

        return ret;
    }

    private string GetStoredCardInfoS(string UEConnectType, string queryDecryptXml)
    {
        // Fuzzy search behind code 7. It selects non-online, active local cards whose organisation
        // link belongs to the requesting store's account, matched on code, name or phone with LIKE
        // '%text%' joined by OR and ordered by code. It then asks the online service with the same
        // values and merges the answer through getStoreCardInfos; a null DataSet at the end gives
        // the not-found envelope.
        string resultUE = "";
        string UEcardstatus = "";
        string ErrString = "";
        var fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");       //门店档案ID
        var fchrStoredCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");            //储值卡编码
        string fchrCustomerName = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
        string fchrCustomerPhone = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");

        try
        {
            var capSql = string.Format(@"  declare  @fchrAccountID varchar(50)
                            select @fchrAccountID = fchrAccountID from storedefine where fchrstoredefineid ='{0}'
                            select distinct s.fchrAccountID,s.fchrStoredCardID,fchrStoredCardCode,fchrItemID,flotAmount,fchrCustomerName,fchrCustomerPhone,fchrCustomerCode,fdtmCreatedDate,fbitIsStop,fdtmInvalidDate,fchrMemo,fchrSCID,flotDiscount ,fintState ,fchrPassWord,fbitUE from storedcard s
                            left join storedcardorg so on s.fchrstoredcardID = so.fchrstoredcardID
                            where  s.fbitUE<>1 and so.fchrAccountID =@fchrAccountID AND s.fbitNoUsed=0", EscapeSqlValue(fchrStoreDefineID));
            string queryStr = "";

            // Code "12" and name "Li" add AND (fchrStoredCardCode like '%12%' OR fchrCustomerName
            // like '%Li%'), and with no filter text the store's whole card list is returned.
            // EscapeSqlValue only doubles quotes, so % and _ typed by the user keep their LIKE
            // meaning.
            if (fchrStoredCode != "")
            {
                queryStr = " fchrStoredCardCode like '%" + EscapeSqlValue(fchrStoredCode) + "%'";
            }

            if (fchrCustomerName != "")
            {
                if (queryStr.Length > 0)
                {
                    queryStr = queryStr + " OR fchrCustomerName like '%" + EscapeSqlValue(fchrCustomerName) + "%'";
                }
                else
                {
                    queryStr = queryStr + " fchrCustomerName like '%" + EscapeSqlValue(fchrCustomerName) + "%'";
                }
            }

            if (fchrCustomerPhone != "")
            {
                if (queryStr.Length > 0)
                {
                    queryStr = queryStr + " OR fchrCustomerPhone like '%" + EscapeSqlValue(fchrCustomerPhone) + "%'";
                }
                else
                {
                    queryStr = queryStr + " fchrCustomerPhone like '%" + EscapeSqlValue(fchrCustomerPhone) + "%'";
                }
            }

            if (queryStr.Length > 0)
            {
                capSql = capSql + " AND (" + queryStr + ")";
            }
            capSql += " ORDER BY fchrStoredCardCode asc ";
            dsStoredCard = DatabaseUtility.ExecuteDataSet(capSql);
            // The online query JSON uses checkpwd "2" and nostopjudge "1" and inserts name, phone
            // and code as received. It is sent on every call, whatever the card or the connect
            // type, and only a non-empty answer is merged.
            string jsonstr = "{\"checkpwd\":\"2\",\"nostopjudge\":\"1\",\"cname\":\""
                                   + fchrCustomerName + "\",\"cphone\":\""
                                   + fchrCustomerPhone + "\",\"pwd\":\"\",\"cardcode\":\"" + fchrStoredCode + "\"}";
            resultUE = SCHandUE.DealMethodUE(UEConnectType, "0", queryDecryptXml, fchrStoredCode, jsonstr, ref ErrString, ref UEcardstatus);
            //有查询到点击查询获取更新信息，否则不显示
            if (resultUE != "")
            {
                dsStoredCard = SCHandUE.getStoreCardInfos(UEConnectType, fchrStoredCode, resultUE, fchrStoreDefineID, dsStoredCard);
            }
            if (dsStoredCard != null)
            {
                var sWelSerResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                var ret = sWelSerResult;
                return ret;
            }
            else
            {
                ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STORENOTEXISTS");
                if (string.IsNullOrEmpty(ErrString))
                {
                    ErrString = "您无权查看此卡信息或者卡号不存在";
                }
                var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString)) + "</Error></WebSeriveResult>";
                var ret = sWelSerResult;
                return ret;
            }
        }
        catch (Exception ex)
        {

            Logger.WriteLine(ex.Message);
            var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            var ret = sWelSerResult;
            return ret;
        }
    }
    /// <summary>
    /// 获取卡消费记录信息
    /// </summary>
    /// <param name="queryDecryptXml">查询条件</param>
    /// <returns> 卡消费记录信息</returns>
    private string GetStoredCardRecord(string UEConnectType, string queryDecryptXml)
    {
        // History behind code 4. Online records are fetched first and staged in
        // StoredCardRecordUEQuery under a fresh GUID, queryID, and a visibility query then decides
        // the shape of the reply. If the requesting store may not see the card, only the staged
        // online rows are returned. Otherwise procQueryStoredCard fills a temp table with local
        // history, which is filtered and, when online rows exist, united with them; the staged
        // rows are deleted afterwards in both cases.
        string Errdesc = "";
        string UEcardstatus = "";
        string resultXml = "";
        string queryID = Guid.NewGuid().ToString();
        var fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");       //门店档案ID
        var fchrStoredCode = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCode");            //储值卡编码
        string connectstring;
        var fdtmBeginDate = this.GetQueryFieldValue(queryDecryptXml, "fdtmBeginDate");
        var fdtmEndDate = this.GetQueryFieldValue(queryDecryptXml, "fdtmEndDate");
        var fchrCustomerName = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerName");
        var fchrCustomerPhone = this.GetQueryFieldValue(queryDecryptXml, "fchrCustomerPhone");
        var fbitRelating = this.GetQueryFieldValue(queryDecryptXml, "fbitRelating");

        DataSet data = null;


        //取得在线调用组件提供需要更新的信息
        if (fchrStoredCode != "")
        {
            // With a card code, the online service is asked only about a card isUECard recognises;
            // with no code it is asked on every call. Here Errdesc is a string that receives the
            // online error text, and an error or empty answer leaves data null.
            if (SCHandUE.isUECard(fchrStoredCode))
            {
                string resultUE = SCHandUE.DealMethodUE(UEConnectType, "4", queryDecryptXml, fchrStoredCode, "", ref Errdesc, ref UEcardstatus);
                if (Errdesc == "" && resultUE != "")
                {//返回空串就不要继续了

                    data = SCHandUE.getCardRecordInfo(UEConnectType, queryID, resultUE);
                }

            }
        }
        else
        {
            string resultUE = SCHandUE.DealMethodUE(UEConnectType, "4", queryDecryptXml, fchrStoredCode, "", ref Errdesc, ref UEcardstatus);
            if (Errdesc == "" && resultUE != "")
            {//返回空串就不要继续了

                data = SCHandUE.getCardRecordInfo(UEConnectType, queryID, resultUE);
            }
        }

        //添加到临时表，有数据返回，没数据就不要返回
        if (data != null && data.Tables[0].Rows.Count > 0)
        {
            // These names are the column list RunBulkCopy receives for the staging table. The
            // later queries find the staged rows by fchrMainID = queryID.
            string Columns = "fchrMainID,fchrNewStoredCardCode,fchrOldstoredcardcode,fdtmDisplayDate,fchrType,flotSaveAmount,flotExpensiveAmount,flotBackAmount,flotAmount,fchrMemo,flotRealAmount,flotDiscount,fchrItems,fchrMaker,gatherdetailid,"
                 +
                            "flotDiscountAmount,fchrStoreName";
            DatabaseUtility.RunBulkCopy(data, "StoredCardRecordUEQuery", Columns);
        }
        else
        {
            // With no online rows queryID becomes null, which leaves the UNION with staged rows
            // out of the final query.
            queryID = null;
        }
        string ErrString;
        try
        {
            StringBuilder sb = new StringBuilder();
            // Same visibility test as GetStoredCardInfo, but without the fbitUE and unused
            // filters; "where 1=1" lets every optional condition start with AND.
            var sql = "select fchrStoreDefineID from storedefine where fchrAccountID in (select a.fchrAccountID from storedcardOrg a inner join storedcard b on a.fchrStoredCardID = b.fchrStoredCardID where 1=1 ";

            if (fchrStoredCode != "")
            {
                sql += " and  fchrStoredCardCode='" + EscapeSqlValue(fchrStoredCode) + "'";
            }
            if (fchrCustomerName != "")
            {
                sql += " and  fchrCustomerName='" + EscapeSqlValue(fchrCustomerName) + "'";
            }
            if (fchrCustomerPhone != "")
            {
                sql += " and  fchrCustomerPhone='" + EscapeSqlValue(fchrCustomerPhone) + "'";
            }

            sql += ") and fchrStoreDefineID ='" + EscapeSqlValue(fchrStoreDefineID) + "' ";

            dsStoredCard = DatabaseUtility.ExecuteDataSet(sql);
            ErrString = getms.GetLangeMessage(languageType, "RES_STR_MESSAGE_STORECARDOPERAT_STORENOTEXISTS");
            // When the store may not see the card, the reply holds only the staged online rows:
            // type codes are mapped to Chinese labels, amounts are rounded to two places and type
            // 6 rows are left out. The staged rows are then deleted.
            if (dsStoredCard == null || dsStoredCard.Tables[0].Rows.Count == 0)
            {
                sb.Append("    Select fchrNewStoredCardCode as fchrNewStoredCardCode, ");
                // fbitRelating "1" adds the old card code both as a column and as a sort key, so
                // the selected columns and the ordering change together.
                if (fbitRelating == "1")
                {
                    sb.Append(" fchrOldstoredcardcode as fchrOldstoredcardcode, ");
                }
                // The discount is the save amount minus the real amount unless the real amount is
                // 0: save 100 and real 90 give 10.
                sb.AppendFormat(@"fdtmDisplayDate as fdtmDisplayDate,
                            case fchrType when '1' then '充值' when '2' then '消费' when '3' then '退货'when '6' then '换卡' when '22' then '绑定在线账户'   else '' end  as fchrType,
                            round(flotSaveAmount,2) as flotSaveAmount,
                            round(flotExpensiveAmount,2) as flotExpensiveAmount,
                            round( flotBackAmount,2) as flotBackAmount,
                            round(flotAmount,2) as flotAmount,a.fchrMemo as fchrMemo,
                            round(flotRealAmount,2) as flotRealAmount,
                            (case when flotRealAmount =0 then 0 else round(flotSaveAmount - flotRealAmount,2) END) as flotDiscount,
                            fchrItems as fchrItems,
                            a.fchrMaker as fchrMaker,main.fchrCode as fchrRetailVouchCode ,
                          (case fchrType when '2' then a.flotDiscount else 0 end ) as  flotUseDiscount, 0 as flotNetAmount, flotDiscountAmount ,'' as fchrRechargeName ,0 as flotGivePoint ,fchrStoreName 
                            from StoredCardRecordUEQuery a with (nolock) 
                            left join GatheringVouchDetail  detail on a.gatherdetailid =cast(detail.fchrGatheringVouchDetailID as varchar(50))
			                left join GatheringVouch gv on detail.fchrGatheringVouchID=gv.fchrGatheringVouchID 
			                left join RetailVouch main on main.fchrRetailVouchID =gv.fchrRetailVouchID  
                            Where fchrType <>'6' and fchrMainID='{0}' order by fchrNewStoredCardCode ", queryID);
                if (fbitRelating == "1")
                {
                    sb.Append(" ,fchrOldstoredcardcode ");
                }
                sb.Append(" ,fdtmDisplayDate asc ");

                dsStoredCard = DatabaseUtility.ExecuteDataSet(sb.ToString());
                if (dsStoredCard != null)
                {
                    resultXml = NetworkUtility.EncodeDataSet(dsStoredCard);
                    connectstring = " delete from StoredCardRecordUEQuery where fchrMainID='" + queryID + "'";
                    DatabaseUtility.RunNonQuery(connectstring);
                }
                else
                {
                    resultXml = "";
                }
                return resultXml;
            }
            else
            {
                DataTable dt = dsStoredCard.Tables[0];
                if (dt.Rows.Count == 0)
                {
                    resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrString)) + "</Error></WebSeriveResult>";
                    return resultXml;
                }

                // Declares the procedure arguments. End date, begin date, relation flag and
                // language are always set from the query; card code, name and phone are set only
                // when given and otherwise stay NULL.
                sb.AppendFormat("Declare @fdtmEndDate datetime\r\n                                 Set @fdtmEndDate='{0}'\r\n                                 Declare @fchrOrgID nvarchar(100)\r\n                                 Set @fchrOrgID='(select fchrTempStoredCardID from #TempTable)'\r\n                                 Declare @fdtmBeginDate datetime\r\n                                 Set @fdtmBeginDate='{1}'\r\n                                 Declare @fchrEndCode varchar(100)\r\n                                 Set @fchrEndCode=null\r\n                                 Declare @fchrStartCode varchar(100)\r\n                                 Set @fchrStartCode=null\r\n                                 Declare @fbitRelation int\r\n                                 Set @fbitRelation='{2}'\r\n                                Declare @languageType varchar(20)\r\n                                    Set @languageType='{3}'\r\n                                Declare @fchrStoredCardCode nvarchar(1000)\r\n                                Declare @fchrCustomerName nvarchar(100)\r\n                                Declare @fchrCustomerPhone nvarchar(100) ",
                        EscapeSqlValue(fdtmEndDate), EscapeSqlValue(fdtmBeginDate), EscapeSqlValue(fbitRelating), EscapeSqlValue(languageType));
                if (fchrStoredCode != "")
                {
                    sb.Append(" Set @fchrStoredCardCode='" + EscapeSqlValue(fchrStoredCode) + "' ");
                }
                if (fchrCustomerName != "")
                {
                    sb.Append(" Set @fchrCustomerName='" + EscapeSqlValue(fchrCustomerName) + "' ");
                }
                if (fchrCustomerPhone != "")
                {
                    sb.Append(" Set @fchrCustomerPhone='" + EscapeSqlValue(fchrCustomerPhone) + "' ");
                }

                // INSERT EXEC requires #TempQueryStoredCard to match procQueryStoredCard's result
                // set column for column, so any change to the procedure's output needs the same
                // change here.
                sb.Append(" create table #TempQueryStoredCard\r\n                            (fchrStoredCardCode nvarchar(100),fchrNewStoredCardCode nvarchar(100),fchrOldstoredcardcode nvarchar(100),\r\n                             fchrStoredCardID nvarchar(100),fdtmOperatingDate datetime,fdtmDisplayDate nvarchar(19),\r\n                             fintType int,fchrType nvarchar(100),flotCurrentAmount float,flotAmount float,\r\n                             flotSaveAmount float,flotExpensiveAmount float,flotBackAmount float,flotCardAmount float,\r\n                             fchrCustomerName nvarchar(100),\r\n                             fchrCustomerPhone nvarchar(100),fchrNewStoredCardID varchar(100),fchrStoreName varchar(100),\r\n                             fchrMemo nvarchar(200),flotRealAmount FLOAT,fchrMaker NVARCHAR(50),fchrItems NVARCHAR(4000),\r\n                            fchrItemType NVARCHAR(200),fchrItemTypeName NVARCHAR(200),fchrITemCode NVARCHAR(200),fchrItemName NVARCHAR(200),MoneyPB int,fchrRetailVouchCode NVARCHAR(500),\r\n                            flotUseDiscount float,flotNetAmount float,flotDiscountAmount float,fchrRechargeName  varchar(100),flotGivePoint decimal(28,6),fchrArea varchar(50),fchrAreaName varchar(100))\r\n                            insert into #TempQueryStoredCard\r\n                                exec [procQueryStoredCard] @fbitRelation,@fdtmBeginDate,@fdtmEndDate,@fchrStoredCardCode,@fchrStartCode,@fchrEndCode,@fchrCustomerName,@fchrCustomerPhone,NULL,@languageType,null,'1'\r\n                            ");
                sb.Append("Select fchrNewStoredCardCode as fchrNewStoredCardCode, ");
                if (fbitRelating == "1")
                {
                    sb.Append(" fchrOldstoredcardcode as fchrOldstoredcardcode, ");
                }
                // Local rows are rounded to each row's MoneyPB digits, and the bind label is
                // excluded. Operating dates are compared as yyyy-mm-dd text, so both bounds
                // include whole days, and only cards whose organisation link belongs to the
                // requesting store's account are kept. Local type 17 rows show no discount.
                sb.AppendFormat(@"fdtmDisplayDate as fdtmDisplayDate,
                            fchrType as fchrType,
                            round(flotSaveAmount,MoneyPB) as flotSaveAmount,
                            round(flotExpensiveAmount,MoneyPB) as flotExpensiveAmount,
                            round( flotBackAmount,MoneyPB) as flotBackAmount,
                            round(flotAmount,MoneyPB) as flotAmount,fchrMemo as fchrMemo,
                            round(flotRealAmount,MoneyPB) as flotRealAmount,
                            (case when (flotRealAmount =0 or fintType=17) then 0 else round(flotSaveAmount - flotRealAmount,MoneyPB) END) as flotDiscount,
                            fchrItems as fchrItems,
                            fchrMaker as fchrMaker,fchrRetailVouchCode ,
                            flotUseDiscount,flotNetAmount,flotDiscountAmount ,fchrRechargeName ,flotGivePoint ,fchrStoreName  
                            from #TempQueryStoredCard  with (nolock)
                            Where  fchrType<> '绑定在线账户'   And (Convert(char(10),fdtmOperatingDate,126) <= @fdtmEndDate)
                            And (Convert(char(10),fdtmOperatingDate,126) >= @fdtmBeginDate)
                            and fchrStoredCardID in (SELECT fchrStoredCardID  FROM dbo.StoredCardOrg d with(nolock) where fchrAccountID =(select fchrAccountID  from StoreDefine with(nolock) where fchrStoreDefineID ='{0}'))
                            ", EscapeSqlValue(fchrStoreDefineID));

                // With staged online rows, the local select is joined by UNION ALL. Both sides
                // include fchrOldstoredcardcode under the same fbitRelating test so their column
                // lists stay aligned, and the trailing ORDER BY sorts the union as a whole. The
                // delete runs in the same batch, after the select.
                if (queryID != null && queryID != "")
                {

                    sb.Append("  UNION ALL Select fchrNewStoredCardCode as fchrNewStoredCardCode, ");
                    if (fbitRelating == "1")
                    {
                        sb.Append(" fchrOldstoredcardcode as fchrOldstoredcardcode, ");
                    }
                    sb.AppendFormat(@"fdtmDisplayDate as fdtmDisplayDate,
                            case fchrType when '1' then '充值' when '2' then '消费' when '3' then '退货'when '6' then '换卡' when '22' then '绑定在线账户'   else '' end  as fchrType,
                            round(flotSaveAmount,2) as flotSaveAmount,
                            round(flotExpensiveAmount,2) as flotExpensiveAmount,
                            round( flotBackAmount,2) as flotBackAmount,
                            round(flotAmount,2) as flotAmount,a.fchrMemo as fchrMemo,
                            round(flotRealAmount,2) as flotRealAmount,
                            (case when flotRealAmount =0 then 0 else round(flotSaveAmount - flotRealAmount,2) END) as flotDiscount,
                            fchrItems as fchrItems,
                            a.fchrMaker as fchrMaker,main.fchrCode as fchrRetailVouchCode ,
                             (case fchrType when '2' then a.flotDiscount else 0 end )  as  flotUseDiscount, 0 as flotNetAmount,  flotDiscountAmount ,'' as fchrRechargeName ,0 as flotGivePoint,fchrStoreName
                            from StoredCardRecordUEQuery a with (nolock)
			                left join GatheringVouchDetail  detail on a.gatherdetailid =cast(detail.fchrGatheringVouchDetailID as varchar(50))
			                left join GatheringVouch gv on detail.fchrGatheringVouchID=gv.fchrGatheringVouchID 
			                left join RetailVouch main on main.fchrRetailVouchID =gv.fchrRetailVouchID  
                            Where fchrType <>'6' and fchrMainID='{0}' order by fchrNewStoredCardCode ", queryID);
                    if (fbitRelating == "1")
                    {
                        sb.Append(" ,fchrOldstoredcardcode ");

                    }
                    sb.Append(" ,fdtmDisplayDate asc ");
                    sb.AppendFormat(" delete from StoredCardRecordUEQuery where fchrMainID='{0}'", queryID);
                }
                else

                {
                    // Without online rows, the local select gets its own ordering.
                    sb.Append(" order by fchrNewStoredCardCode");
                    if (fbitRelating == "1")
                    {
                        sb.Append(" ,fchrOldstoredcardcode ");
                    }
                    sb.Append(" ,fdtmDisplayDate asc ");
                }

                // The temp table is dropped at the end of the same batch, and one ExecuteDataSet
                // call executes the whole batch.
                sb.Append(" drop table #TempQueryStoredCard ");
                dsStoredCard = DatabaseUtility.ExecuteDataSet(sb.ToString());
                if (dsStoredCard != null)
                {
                    resultXml = NetworkUtility.EncodeDataSet(dsStoredCard);
                }
                else
                {
                    resultXml = "";
                }
                return resultXml;
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return resultXml;
        }
    }
    private string GetStoredCarException(string queryDecryptXml)
    {
        // Lists the store's unprocessed card exceptions (fintState 0), newest first, with the
        // state shown as a label; a null DataSet gives an empty string.
        var fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoreDefineID");       //门店档案ID
        try
        {


            var capSql = string.Format(@"  Select fchrStoredCardExceptionID,fchrStoredCardCode,flotAmount,flotAmountCard,flotAmountDiff,(case when fintState =0 then '未处理' when fintState =1 then '已处理' else '' end) as fchrState,fdtmAdd 
                                    from StoredCardException where fintState =0 
                                    and fchrstoredefineid ='{0}'", EscapeSqlValue(fchrStoreDefineID));
            capSql += " ORDER BY fdtmAdd desc ";
            dsStoredCard = DatabaseUtility.ExecuteDataSet(capSql);
            if (dsStoredCard != null)
            {
                var sWelSerResult = NetworkUtility.EncodeDataSet(dsStoredCard);
                var ret = sWelSerResult;
                return ret;
            }
            else
            {
                string sWelSerResult = "";
                var ret = sWelSerResult;
                return ret;
            }
        }
        catch (Exception ex)
        {

            Logger.WriteLine(ex.Message);
            var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            var ret = sWelSerResult;
            return ret;
        }
    }
    private string SetStoredCarException(string queryDecryptXml)
    {

        // The local named fchrStoreDefineID holds the fchrStoredCardExceptionID filter. The update
        // marks that exception handled, recording the handler's name and the server's current time
        // in fdtmDeal and fdtmLastModifyTime. Success is an empty string whether or not a row
        // matched.
        var fchrStoreDefineID = this.GetQueryFieldValue(queryDecryptXml, "fchrStoredCardExceptionID");
        string capSql;
        var fchrDealMan = this.GetQueryFieldValue(queryDecryptXml, "fchrDealMan");
        try
        {
            capSql = string.Format(@"  update StoredCardException set fintState = 1,fdtmDeal=getdate(),fdtmLastModifyTime=getdate(),fchrDealMan='{0}'
            where fchrStoredCardExceptionID ='{1}'", EscapeSqlValue(fchrDealMan), EscapeSqlValue(fchrStoreDefineID));
            DatabaseUtility.RunNonQuery(capSql);
            return "";
        }
        catch (Exception ex)
        {

            Logger.WriteLine(ex.Message);
            var sWelSerResult = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            var ret = sWelSerResult;
            return ret;
        }
    }

    /// <summary>
    /// 获取ID
    /// </summary>
    /// <param name="storedcardcode">储值卡编码</param>
    /// <returns> 储值卡ID</returns>
    private string getstoredCardID(string storedcardcode)
    {
        // Returns the ID of the first active card with this code, or an empty string for an empty
        // code, no matching row, or any query failure.
        if (storedcardcode == "")
        {
            return "";
        }
        string fchrStoredCardID = "";
        try
        {
            string queryStr = @"  select fchrStoredCardID,fchrstoredcardCode,flotAmount,flotDiscount from StoredCard with(nolock) where fchrstoredcardCode ='{0}' and fbitNoused = 0";
            queryStr = String.Format(queryStr, EscapeSqlValue(storedcardcode));
            DataSet myDataSet = DatabaseUtility.ExecuteDataSet(queryStr);

            if (myDataSet != null && myDataSet.Tables[0].Rows.Count > 0)
            {
                fchrStoredCardID = myDataSet.Tables[0].Rows[0]["fchrStoredCardID"].ToString();
                return fchrStoredCardID;
            }
        }
        catch (Exception)
        {
        }

        return fchrStoredCardID;
    }
    /// <summary>
    /// 判断收款流水是否存在储值卡记录
    /// </summary>
    /// <param name="queryDecryptXml">查询条件</param>
    /// <returns> 存在记录或无收款流水时返回TRUE</returns>
    private bool CheckStoreCardRecord(string queryDecryptXml)
    {
        string fchrGatheringVouchDetailID = this.GetQueryFieldValue(queryDecryptXml, "fchrGatheringVouchDetailID");       //收款流水
        // With no gathering line ID there is nothing to check, so the result is true. Otherwise
        // any StoredCardRecord row carrying that ID gives true, and no row, a null DataSet or a
        // failed query gives false.
        if (string.IsNullOrEmpty(fchrGatheringVouchDetailID))
        {
            return true;
        }
        try
        {
            string queryStr = string.Format(@" select * from dbo.StoredCardRecord with(nolock) where fchrGatheringVouchDetailID='{0}' ", EscapeSqlValue(fchrGatheringVouchDetailID));

            DataSet myDataSet = DatabaseUtility.ExecuteDataSet(queryStr);
            if (myDataSet != null && myDataSet.Tables[0].Rows.Count > 0)
            {
                return true;
            }

        }
        catch (Exception)
        {
        }

        return false;
    }
    /// <summary>
    /// 写储值卡详细信息
    /// </summary>
    /// <param name="queryXml">查询信息</param>
    /// <returns></returns>
    private string WriteStoredCardlog(string fintType, string queryXml)
    {
        // Parses each data element's MyFilter entries by XPath. Each pass overwrites the same
        // locals, so after the loop they hold the last element's values. fchrStoredCode,
        // fchrStoreDefineID, flotAmount and fintType are read without a null test and must be
        // present; the others keep their defaults when absent.
        XmlDocument doc = new XmlDocument();
        XmlDocument doc1 = new XmlDocument(); ;
        doc1.LoadXml(queryXml);
        XmlElement root = doc1.DocumentElement; 
        XmlNode node; string fchrStoredCode = "", fchrStoredCardID = "", fchrStoreDefineID = ""; string flotAmount = "0", flotGivePoint = "0", flotRealAmount = "0", flotDisAmount = "0";
        string fchrMaker = "", fchrItem = "", fchrOperator = "", fchrGatheringVouchDetailID = "";
        string fchrRechargePloyID = "", fdtmOperatingDate = "", fchrOldStoredCardID = "", fchrMemo = "", fintTypeStr = ""; decimal flotCurrentAmounts = 0; string flotCurrentAmount = "0";
        string logSql;
        foreach (XmlNode xn in root.SelectNodes("data"))
        {
            // Loading the element's outer XML into a separate document lets each XPath start at
            // data/Filter.
            doc.LoadXml(xn.OuterXml);
            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrStoredCode']");
            fchrStoredCode = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrStoreDefineID']");
            fchrStoreDefineID = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='flotAmount']");
            flotAmount = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='flotRealAmount']");
            if (node != null)
                flotRealAmount = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='flotGivePoint']");
            if (node != null)
                flotGivePoint = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='flotBalance']");
            if (node != null)
                flotCurrentAmount = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='flotDisAmount']");
            if (node != null)
                flotDisAmount = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrMaker']");
            if (node != null)
                fchrMaker = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrItem']");
            if (node != null)
            {
                fchrItem = node.Attributes["Value"].Value;
                var fchrItemType = node.Attributes["LMark"].Value;
            }

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrOperator']");
            if (node != null)
                fchrOperator = node.Attributes["Value"].Value;

            // When both spellings are present, fchrOperater, read second, wins.
            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrOperater']");
            if (node != null)
                fchrOperator = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrGatheringVouchDetailID']");
            if (node != null)
                fchrGatheringVouchDetailID = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrRechargePloyID']");
            if (node != null)
                fchrRechargePloyID = node.Attributes["Value"].Value;

            // Without fdtmOperatingDate the current local time is used, formatted to milliseconds.
            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fdtmOperatingDate']");
            if (node != null)
                fdtmOperatingDate = node.Attributes["Value"].Value;
            else
                fdtmOperatingDate = string.Format("{0:yyyy-MM-dd HH:mm:ss.fff}", System.DateTime.Now);

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrOldStoredCardID']");
            if (node != null)
                fchrOldStoredCardID = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrNewStoredCardID']");
            if (node != null)
                fchrOldStoredCardID = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrMemo']");
            if (node != null)
                fchrMemo = node.Attributes["Value"].Value;

            node = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fintType']");
            fintTypeStr = node.Attributes["Value"].Value;
            flotCurrentAmounts = new decimal(0);
            // Works out the balance after the operation. Types 1 and 3 add the amount to
            // flotBalance, type 2 subtracts it, and other types keep flotBalance as given: balance
            // 100 with amount 30 gives 130 for type 1 and 70 for type 2. Convert.ToDecimal uses
            // the current culture, so both numbers must be written in its format.
            if (fintTypeStr == "1" || fintTypeStr == "3")
            {
                flotCurrentAmounts = Convert.ToDecimal(flotCurrentAmount) + Convert.ToDecimal(flotAmount);
                flotCurrentAmount = flotCurrentAmounts.ToString();
            }
            if (fintTypeStr == "2")
            {
                flotCurrentAmounts = Convert.ToDecimal(flotCurrentAmount) - Convert.ToDecimal(flotAmount);
                flotCurrentAmount = flotCurrentAmounts.ToString();
            }
        }
        // The card is resolved from the last element's code, and an unknown code ends the method
        // with an empty string.
        fchrStoredCardID = getstoredCardID(fchrStoredCode);
        if (fchrStoredCardID == "")
        {
            return "";
        }
        logSql = @"insert into StoredCardRecord (fchrStoredCardID,fdtmOperatingDate,fintType,flotCurrentAmount,flotAmount,fchrMemo,flotRealAmount,fchrMaker,fchrItems,flotUseDiscount,flotDiscount ";
        if (fchrGatheringVouchDetailID != "")
        {
            logSql += ",fchrGatheringVouchDetailID ";
        }
        if (fchrStoreDefineID != "")
        {
            logSql += ",fchrStoreDefineID ";
        }
        if (fchrOldStoredCardID != "")
        {
            logSql += ",fchrOldStoredCardID ";
        }
        if (fchrRechargePloyID != "")
        {
            logSql += ",fchrRechargePloyID ";
        }
        if (flotGivePoint != "")
        {
            logSql += ",flotGivePoint ";
        }

        logSql += @",fbitUE) values ('" + fchrStoredCardID + @"','" + fdtmOperatingDate + @"','" + fintTypeStr + @"','" + flotAmount + @"','" + flotCurrentAmount + @"','" + fchrMemo + @"','" + flotRealAmount + @"','" + fchrMaker + @"','" + fchrItem + @"','" + flotDisAmount + @"','" + flotDisAmount + @"'";
        if (fchrGatheringVouchDetailID != "")
        {
            logSql += ",'" + fchrGatheringVouchDetailID + @"'";
        }
        if (fchrStoreDefineID != "")
        {
            logSql += ",'" + fchrStoreDefineID + @"'";
        }
        if (fchrOldStoredCardID != "")
        {
            logSql += ",'" + fchrOldStoredCardID + @"'";
        }
        if (fchrRechargePloyID != "")
        {
            logSql += ",'" + fchrRechargePloyID + @"'";
        }
        if (flotGivePoint != "")
        {
            logSql += ",'" + flotGivePoint + @"'";
        }
        logSql += ",1)";
        return "";
    }

    /// <summary>
    /// 获取XML字段Value
    /// </summary>
    /// <param name="queryXml">查询xml</param>
    /// <returns>返回结果</returns>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Parses the whole query text on every call and returns the Value of the first MyFilter,
        // in document order at any depth, whose Field equals the name exactly, case-sensitively;
        // it returns null when none matches. On a query with several data elements it therefore
        // returns the first element's value. Every MyFilter met before the match must have a Field
        // attribute, and the match must have a Value attribute.
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);
        XmlNodeList l = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in l)
        {
            if (node.Attributes["Field"].Value == filedName)
            {
                var retStr = node.Attributes["Value"].Value;
                return retStr;
            }
        }
        return null;
    }

    private string GetQueryflotAmountValue(string UEConnectType, string fchrStoredCode, string fchrStoreDefineID)
    {
        // Fetches a card's balance after an online debit. It builds a code-0 query for the online
        // service with fbitQueryByUE "1" and the language fixed to zh-CN, inserting code and store
        // into the XML as given. An online error yields "0".
        string flotAmount = "0";
        string ErrString = "";
        string UEcardstatus = "";
        string str = "<data><Filter><MyFilter Field='fintType' Expression='=' LMark='' Value='0' RMark=''/>"
            + "   <MyFilter Field='fchrStoredCode'  Expression='=' LMark='' Value='" + fchrStoredCode + "' RMark=''/>"
            + "  <MyFilter Field='fchrStoreDefineID' Expression='=' LMark='' Value='" + fchrStoreDefineID + "' RMark=''/>"
            + "  <MyFilter Field='flotAmount' Expression='=' LMark=''  Value='0' RMark='' /> "
            + "<MyFilter Field='fchrType' Expression='=' LMark='' Value='2' RMark=''/>"
            + " <MyFilter Field='Language' Expression='=' LMark='' Value='zh-CN' RMark=''/>"
            + " <MyFilter Field='fbitQueryByUE'  Expression='=' LMark='' Value='1' RMark=''/> </Filter></data>";
        string result = SCHandUE.DealMethodUE(UEConnectType, "0", str, fchrStoredCode, "", ref ErrString, ref UEcardstatus);
        if (ErrString != "")
        {
            return "0";
        }

        if (result != "")
        {
            // Json.NET turns the JSON answer into XML, which needs a single root property, and
            // fStorageBalance is read as a child of that root. {"data":{"fStorageBalance":"88.5"}}
            // gives "88.5", and an empty value gives "0". When the element is absent,
            // SelectSingleNode returns null and the resulting exception reaches DealMethod's
            // catch.
            XmlDocument xd = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(result);
            flotAmount = xd.DocumentElement.SelectSingleNode("fStorageBalance").InnerText;
            if (flotAmount == null || flotAmount == "")
            {
                flotAmount = "0";
            }

        }

        return flotAmount;
    }

    private static string EscapeSqlValue(string value)
    {
        // Doubles each single quote, which is how T-SQL writes a quote inside a string literal:
        // O'Neil becomes O''Neil. Null stays null, and string concatenation then writes it as
        // nothing.
        return value == null ? null : value.Replace("'", "''");
    }
}
