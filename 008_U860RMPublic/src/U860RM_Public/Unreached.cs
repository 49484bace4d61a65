// Members of the components' COM interfaces that no part of the program calls (the back-office
// management screens that called them are not part of it). Each answers through its error
// argument that it is not available here and changes nothing.
using System.Data.SqlClient;
using ADODB;

namespace U860RM_Public.U860RM_Public
{
    public partial class ClsNotice
    {
        /// <summary>
        /// Overwrites whatever the caller passed in ErrDesc, so a caller that treats a non-empty
        /// ErrDesc as failure (as GetSysTime and SetSN do with theirs) sees this call fail;
        /// OutXmlData is never assigned and keeps the caller's value.
        /// </summary>
        public object DeleteNotice(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            // The text starts with the class and method name before the full-width colon, so one
            // log line tells which of the many identical-looking members answered.
            ErrDesc = "ClsNotice.DeleteNotice：此功能不在本系统中。";
            // Null is the only result; a caller that reads the return as reply XML gets nothing to
            // parse.
            return null;
        }

        /// <summary>
        /// No message is sent; StrOutXML stays as the caller left it.
        /// </summary>
        public object RM_SendMessage(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsNotice.RM_SendMessage：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Nothing is written for the notice in StrInXML; ErrDesc alone carries the outcome.
        /// </summary>
        public object SaveNotice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsNotice.SaveNotice：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsWXDataSync
    {
        /// <summary>
        /// The sale data in StrInXML is not read, so nothing is synchronised and StrOutXML is left
        /// untouched.
        /// </summary>
        public object SynchSaleData(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWXDataSync.SynchSaleData：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// UserInfo is a ref argument here but is left unchanged; only ErrDesc is set.
        /// </summary>
        public object getPageData(ref string UserInfo, ref object ErrDesc)
        {
            ErrDesc = "ClsWXDataSync.getPageData：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsWholeFavorable
    {
        /// <summary>
        /// One of several SaveReceipt members across these classes; each gives its own class name
        /// in the message, so their errors can be told apart.
        /// </summary>
        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWholeFavorable.SaveReceipt：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsChangeGroup
    {
        /// <summary>
        /// Returns false with the reason in strErr, a ref string rather than an object; no query
        /// runs on Conn, so its state and any open transaction stay as the caller had them.
        /// </summary>
        public bool CheckDeleteLimit(ADODB.Connection Conn, string ReceiptID, ref string strErr)
        {
            strErr = "ClsChangeGroup.CheckDeleteLimit：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// StrInXml is not parsed; the group change is not saved.
        /// </summary>
        public object SaveChangeGroup(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsChangeGroup.SaveChangeGroup：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsChangeNo
    {
        /// <summary>
        /// Neither this nor SetChangeNoStopOrStart reads inXML or writes outXml.
        /// </summary>
        public object SetChangeNoDistribute(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsChangeNo.SetChangeNoDistribute：此功能不在本系统中。";
            return null;
        }

        public object SetChangeNoStopOrStart(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsChangeNo.SetChangeNoStopOrStart：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsDailyReport
    {
        /// <summary>
        /// No receipt is deleted; OutXmlData keeps its incoming value.
        /// </summary>
        public object DeleteReceipt(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDailyReport.DeleteReceipt：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// No balance is read, so OutXML holds no balance data afterwards.
        /// </summary>
        public object GetBalanceInfo(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsDailyReport.GetBalanceInfo：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Returns null; the balance in InXmlData is not stored.
        /// </summary>
        public object SaveBalanceInfo(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDailyReport.SaveBalanceInfo：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// The serial numbers in InXmlData are not saved here; the SN handling that does write
        /// serial numbers is in ClsStoredCard's setSNStatus family.
        /// </summary>
        public object SaveSerialNumber(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDailyReport.SaveSerialNumber：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsDeposit
    {
        /// <summary>
        /// Takes no UserInfo; LicenseCode is not checked, and null comes back with the message
        /// rather than a verdict.
        /// </summary>
        public object CheckLicense(string LicenseCode, ref object ErrDesc)
        {
            ErrDesc = "ClsDeposit.CheckLicense：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// The error argument is the lower-case errdesc, the last of three, and the input is a
        /// plain string; outXmlData is not set.
        /// </summary>
        public object GetUserInfo_OL(string inXmlData, ref object outXmlData, ref object errdesc)
        {
            errdesc = "ClsDeposit.GetUserInfo_OL：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsDistribute
    {
        /// <summary>
        /// Deletes nothing; ErrDesc is the only output.
        /// </summary>
        public object DeleteDistributeInfo(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.DeleteDistributeInfo：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// This and the ByRetailPriceOnStore variant below both answer the same way; neither reads
        /// InXmlData.
        /// </summary>
        public object SaveDistributeInfo(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SaveDistributeInfo：此功能不在本系统中。";
            return null;
        }

        public object SaveDistributeInfo_ByRetailPriceOnStore(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SaveDistributeInfo_ByRetailPriceOnStore：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Null return with the class-qualified message, like the other SaveReceipt members.
        /// </summary>
        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SaveReceipt：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Bool-returning members answer false, so a caller that checks only the return value also
        /// sees a failure.
        /// </summary>
        public bool SetBaseInfoDistribute(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SetBaseInfoDistribute：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// False with the message; no distribution rows are written.
        /// </summary>
        public bool SetDistribute(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SetDistribute：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Nothing runs on the ADODB Conn; ItemClassID is a ref argument left as passed, and the
        /// error goes to a ref string.
        /// </summary>
        public bool SetDistribute_ItemClass(Connection Conn, string AccountID, string StoreID, ref string ItemClassID, ref string ErrDesc)
        {
            ErrDesc = "ClsDistribute.SetDistribute_ItemClass：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Same answer as SetDistribute_ItemClass but through the object-typed ErrDesc used by the
        /// web-facing signature.
        /// </summary>
        public bool SetDistribute_ItemClass_forWeb(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SetDistribute_ItemClass_forWeb：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Returns false; no single-store distribution is applied.
        /// </summary>
        public bool SetDistribute_SingleStore(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsDistribute.SetDistribute_SingleStore：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// The arguments come in a different order here, ErrDesc second and OutXmlData last, so
        /// positional callers must match it; every ref argument except ErrDesc is left unchanged.
        /// </summary>
        public object GetDistributeInfo(ref object UserInfo, ref object ErrDesc, ref object InXmlData, ref object OutXmlData)
        {
            ErrDesc = "ClsDistribute.GetDistributeInfo：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsDog
    {
        /// <summary>
        /// Returns 0 as the count, so a caller that uses the number without checking strErr sees
        /// zero users.
        /// </summary>
        public int GetUserNumber(Connection conn, string AccountID, ref string strErr)
        {
            strErr = "ClsDog.GetUserNumber：此功能不在本系统中。";
            return 0;
        }
    }

    public partial class ClsEmployee
    {
        /// <summary>
        /// The employee data in strInXml is not saved.
        /// </summary>
        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsEmployee.SaveReceipt：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsIngredient
    {
        /// <summary>
        /// Returns null; no ingredient is saved.
        /// </summary>
        public object SaveIngredient(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc)
        {
            ErrDesc = "ClsIngredient.SaveIngredient：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsItemType
    {
        /// <summary>
        /// Item types are not saved; OutXml stays as passed.
        /// </summary>
        public object SaveItemType(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc)
        {
            ErrDesc = "ClsItemType.SaveItemType：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsRetailItemType
    {
        /// <summary>
        /// Returns an empty string rather than null, so a caller receives "" where it would read a
        /// class id.
        /// </summary>
        public string GetCurItemClassID(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailItemType.GetCurItemClassID：此功能不在本系统中。";
            return "";
        }

        /// <summary>
        /// Null with the message; no item adjustment is stored.
        /// </summary>
        public object SaveItemAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailItemType.SaveItemAdjust：此功能不在本系统中。";
            return null;
        }

        public object SaveReceipt(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailItemType.SaveReceipt：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// String-returning like GetCurItemClassID, so the empty-string result comes with the
        /// message.
        /// </summary>
        public string SetUsed(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailItemType.SetUsed：此功能不在本系统中。";
            return "";
        }
    }

    public partial class ClsRetailPrice
    {
        /// <summary>
        /// False with the message; no items are added.
        /// </summary>
        public bool AddAllItem(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.AddAllItem：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Deletes no price; only ErrDesc changes.
        /// </summary>
        public object DeleteItemPrice(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.DeleteItemPrice：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// No price changes are read, so OutXmlData carries none.
        /// </summary>
        public object GetPriceChange(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.GetPriceChange：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// This and MultiAddItem_ByItemTypeIDs both return false without reading their input.
        /// </summary>
        public bool MultiAddItem(string UserInfo, object inXML, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.MultiAddItem：此功能不在本系统中。";
            return false;
        }

        public bool MultiAddItem_ByItemTypeIDs(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.MultiAddItem_ByItemTypeIDs：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Takes an ADODB connection and a ref string for the error; nothing is executed on Conn,
        /// so no price adjustment takes effect.
        /// </summary>
        public bool PriceAdjustAutoEffect(Connection Conn, string PriceAdjustID, string AccountID, ref string strErr)
        {
            strErr = "ClsRetailPrice.PriceAdjustAutoEffect：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Returns null; prices in strInXml are not saved.
        /// </summary>
        public object SaveItemPrice(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.SaveItemPrice：此功能不在本系统中。";
            return null;
        }

        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.SaveReceipt：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// No trace price is saved.
        /// </summary>
        public object SaveTracePrice(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.SaveTracePrice：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Returns false with the message; InXmlData is not read.
        /// </summary>
        public bool SpecialInput(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.SpecialInput：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// Has no output XML argument; false and ErrDesc are the whole answer.
        /// </summary>
        public bool UpdateClsRetailPrice(string UserInfo, object InXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsRetailPrice.UpdateClsRetailPrice：此功能不在本系统中。";
            return false;
        }
    }

    public partial class ClsStore
    {
        /// <summary>
        /// False with the message; no account ids are added.
        /// </summary>
        public bool AutoAddAccountID_BaseSave(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.AutoAddAccountID_BaseSave：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// The store is not deleted; outXmlData is left unchanged.
        /// </summary>
        public object Delete(string UserInfo, object inXmlData, ref object outXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.Delete：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Null with the message; none of the store's related records is saved here or by the four
        /// Save members after it.
        /// </summary>
        public object SaveAdjacentStore(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.SaveAdjacentStore：此功能不在本系统中。";
            return null;
        }

        public object SaveDiscountCard(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.SaveDiscountCard：此功能不在本系统中。";
            return null;
        }

        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.SaveReceipt：此功能不在本系统中。";
            return null;
        }

        public object SaveSquad(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.SaveSquad：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Returns false; the settle style is not changed.
        /// </summary>
        public bool SetDefaultSettleStyle(string UserInfo, object inXmlData, ref object outXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.SetDefaultSettleStyle：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// False with the message; the store's used flag is not set.
        /// </summary>
        public bool SetUsed(string UserInfo, object inXmlData, ref object outXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsStore.SetUsed：此功能不在本系统中。";
            return false;
        }
    }

    public partial class ClsStoreDB
    {
        /// <summary>
        /// InXmlData is a plain string here; no database is created, and the result is false.
        /// </summary>
        public bool CreateDB(string UserInfo, string InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsStoreDB.CreateDB：此功能不在本系统中。";
            return false;
        }
    }

    public partial class ClsStoredCard
    {
        /// <summary>
        /// These card members sit beside the SN handlers of ClsStoredCard, which do run; each of
        /// the card and recharge-promotion members here returns null and leaves its output argument
        /// as passed.
        /// </summary>
        public object DeleteCard(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.DeleteCard：此功能不在本系统中。";
            return null;
        }

        public object DeleteRechargePromotion(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.DeleteRechargePromotion：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Null; the stored card in strInXml is not saved.
        /// </summary>
        public object Save(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.Save：此功能不在本系统中。";
            return null;
        }

        public object SaveRechargePromotion(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.SaveRechargePromotion：此功能不在本系统中。";
            return null;
        }

        public object SaveSC_Exp(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.SaveSC_Exp：此功能不在本系统中。";
            return null;
        }

        public object Save_base(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.Save_base：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// The card password is not changed; only ErrDesc is set.
        /// </summary>
        public object SetStoredCardPW(string UserInfo, object strInxml, ref object OutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsStoredCard.SetStoredCardPW：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsVIP
    {
        /// <summary>
        /// The ClsVIP members below share one pattern: inXML is not read, outXml keeps the caller's
        /// value, and the return is null unless the signature returns bool.
        /// </summary>
        public object BatchCheckVIPConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.BatchCheckVIPConsumer：此功能不在本系统中。";
            return null;
        }

        public object BatchDeleteVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.BatchDeleteVipCard：此功能不在本系统中。";
            return null;
        }

        public object BatchStoreVIPCards(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.BatchStoreVIPCards：此功能不在本系统中。";
            return null;
        }

        public object ChangeDigStoreVIPConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.ChangeDigStoreVIPConsumer：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Null with the message; no card's validity is extended.
        /// </summary>
        public object DelayVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DelayVipCard：此功能不在本系统中。";
            return null;
        }

        public object DelayVipCsm(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DelayVipCsm：此功能不在本系统中。";
            return null;
        }

        public object DeleteVIPCardAddPointRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVIPCardAddPointRule：此功能不在本系统中。";
            return null;
        }

        public object DeleteVIPPointPayRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVIPPointPayRule：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Deletes no card; ErrDesc is set and null is returned.
        /// </summary>
        public object DeleteVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVipCard：此功能不在本系统中。";
            return null;
        }

        public object DeleteVipCardClass(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVipCardClass：此功能不在本系统中。";
            return null;
        }

        public object DeleteVipCardType(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVipCardType：此功能不在本系统中。";
            return null;
        }

        public object DeleteVipConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVipConsumer：此功能不在本系统中。";
            return null;
        }

        public object DeleteVipMinus(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVipMinus：此功能不在本系统中。";
            return null;
        }

        public object DeleteVipMinusDetail(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.DeleteVipMinusDetail：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// No minimum amount is computed, so a caller that reads the return value gets null rather
        /// than a number.
        /// </summary>
        public object GetDefaultRuleMinMoney(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetDefaultRuleMinMoney：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Like ClsDeposit.GetUserInfo_OL this takes no UserInfo and sets the lower-case errdesc;
        /// outXmlData is not set.
        /// </summary>
        public object GetUserInfo4CRM(string inXmlData, ref object outXmlData, ref object errdesc)
        {
            errdesc = "ClsVIP.GetUserInfo4CRM：此功能不在本系统中。";
            return null;
        }

        public object GetVIPPoint(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetVIPPoint：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// The SqlConnection is not used, so no code is generated and the connection's state is
        /// unchanged; ReceiptType is not read.
        /// </summary>
        public object GetVIPPointAdjustCode(SqlConnection Cnn, object ReceiptType, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetVIPPointAdjustCode：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Takes a SqlConnection like the other code getters; nothing runs on it and null comes
        /// back.
        /// </summary>
        public object GetVIPPromotionCode(SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetVIPPromotionCode：此功能不在本系统中。";
            return null;
        }

        public object GetVIPPromotionRuleCode(SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetVIPPromotionRuleCode：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// One of the few ClsVIP members that returns bool; it answers false.
        /// </summary>
        public bool GetVipLevelDiscountRate(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetVipLevelDiscountRate：此功能不在本系统中。";
            return false;
        }

        /// <summary>
        /// No minus number is generated; null is returned.
        /// </summary>
        public object GetVipMinusNO(SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.GetVipMinusNO：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Null; the default rule is not saved.
        /// </summary>
        public object SaveDefaultRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveDefaultRule：此功能不在本系统中。";
            return null;
        }

        public object SaveRM_UserDef_Base(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveRM_UserDef_Base：此功能不在本系统中。";
            return null;
        }

        public object SaveVIPCardAddPointRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVIPCardAddPointRule：此功能不在本系统中。";
            return null;
        }

        public object SaveVIPCardClass(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVIPCardClass：此功能不在本系统中。";
            return null;
        }

        public object SaveVIPPointPayRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVIPPointPayRule：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// The card in inXML is not saved; null is returned.
        /// </summary>
        public object SaveVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVipCard：此功能不在本系统中。";
            return null;
        }

        public object SaveVipCardType(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVipCardType：此功能不在本系统中。";
            return null;
        }

        public object SaveVipCard_Base(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVipCard_Base：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// Null with the message; no consumer record is written.
        /// </summary>
        public object SaveVipConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVipConsumer：此功能不在本系统中。";
            return null;
        }

        public object SaveVipMinusDetail(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SaveVipMinusDetail：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// This and SetUsedVipCsm change no used flag.
        /// </summary>
        public object SetUsedVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SetUsedVipCard：此功能不在本系统中。";
            return null;
        }

        public object SetUsedVipCsm(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsVIP.SetUsedVipCsm：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsWXNotice
    {
        /// <summary>
        /// Same behaviour as ClsNotice.DeleteNotice, but the message names ClsWXNotice so the two
        /// can be told apart.
        /// </summary>
        public object DeleteNotice(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsWXNotice.DeleteNotice：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// No material is downloaded; StrOutXML is left as passed.
        /// </summary>
        public object DownLoadWxMaterial(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWXNotice.DownLoadWxMaterial：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// No message is sent; only ErrDesc is set.
        /// </summary>
        public object RM_SendWXMessage(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWXNotice.RM_SendWXMessage：此功能不在本系统中。";
            return null;
        }

        public object SaveWXNotice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWXNotice.SaveWXNotice：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsWxOnLine
    {
        /// <summary>
        /// StrOutXML is a ref string here and stays unchanged; strHandID and StrInXML are not read.
        /// </summary>
        public object CallWxOnLine(string UserInfo, string strHandID, string StrInXML, ref string StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWxOnLine.CallWxOnLine：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsPrintType
    {
        /// <summary>
        /// Null with the message; no print type is saved.
        /// </summary>
        public object SavePrintType(string UserInfo, object InXML, ref object OutXml, ref object ErrDesc)
        {
            ErrDesc = "ClsPrintType.SavePrintType：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsPriceAdjust
    {
        /// <summary>
        /// Neither this nor AutoEffectFPA changes any price; both return null.
        /// </summary>
        public object AuditAndEffect(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsPriceAdjust.AuditAndEffect：此功能不在本系统中。";
            return null;
        }

        public object AutoEffectFPA(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc)
        {
            ErrDesc = "ClsPriceAdjust.AutoEffectFPA：此功能不在本系统中。";
            return null;
        }

        public object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsPriceAdjust.SaveReceipt：此功能不在本系统中。";
            return null;
        }
    }

    public partial class ClsItem
    {
        /// <summary>
        /// Like ClsDistribute.GetDistributeInfo, the error argument comes second; inXmlData and
        /// outXmlData are left as passed.
        /// </summary>
        public object SetPara(object UserInfo, ref object errdesc, ref object inXmlData, ref object outXmlData)
        {
            errdesc = "ClsItem.SetPara：此功能不在本系统中。";
            return null;
        }

        public object SetSysPara(object UserInfo, ref object errdesc, ref object inXmlData, ref object outXmlData)
        {
            errdesc = "ClsItem.SetSysPara：此功能不在本系统中。";
            return null;
        }

        /// <summary>
        /// This and SysStartUp_891 both answer through errdesc only; no start-up step is run.
        /// </summary>
        public object SysStartUp(object UserInfo, ref object errdesc, ref object inXmlData, ref object outXmlData)
        {
            errdesc = "ClsItem.SysStartUp：此功能不在本系统中。";
            return null;
        }

        public object SysStartUp_891(object UserInfo, ref object errdesc, ref object inXmlData, ref object outXmlData)
        {
            errdesc = "ClsItem.SysStartUp_891：此功能不在本系统中。";
            return null;
        }
    }

    /// <summary>The receipt component that the store-database and daily-report components create; no part of the program reaches its work.</summary>
    public class ClsReceipt
    {
        /// <summary>
        /// Returns nothing, so the ref string ErrDesc is the only sign that the call did no work;
        /// no SQL runs on Conn.
        /// </summary>
        public void SetFaileReceiptDetail(SqlConnection Conn, string inXMLDetail, ref string ErrDesc)
        {
            ErrDesc = "ClsReceipt.SetFaileReceiptDetail：此功能不在本系统中。";
        }
    }

    public partial class ClsWXDataSync
    {
        /// <summary>
        /// Private, so only code inside ClsWXDataSync can call it; it returns nothing and reports
        /// through ErrDesc like the public members.
        /// </summary>
        private void UpLoadWxVipConsumer(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            ErrDesc = "ClsWXDataSync.UpLoadWxVipConsumer：此功能不在本系统中。";
        }
    }
}
