/*
 * Connects a retail system to an ERP EAI endpoint by posting XML over HTTP, through the
 * IBackendSystem interface. On the read path, ReadDataEntry validates _params and builds a query
 * with GetEAIInterface. It posts the query, unpacks a base64 gzip reply with DoWithOutXml and
 * checks it and its page count with CheckSucceeded. It then either writes each page through the
 * inbound XSLT to files, or transforms a single result in memory, optionally writing download
 * flags back and taking a snapshot. On the write path, WriteDataEntry stamps token attributes,
 * transforms retail data into workitem packages and hands them to DoWorkSet, which posts them one
 * at a time; SaveStatus then saves whatever packages remain.
 */
using System;
using System.Collections;
using System.Text;
using System.Web;
using System.Xml;
using System.Net;
using System.IO;
using UFIDA.Retail.BackendSystem;
using System.Data;
using System.Data.SqlClient;
using System.Resources;
using System.Diagnostics;
using MSXML2;
using System.Xml.Schema;
using System.Threading;
using System.Collections.Generic;

namespace UFIDA.Retail.BackendSystem
{
    /// <summary>
    /// Per-call state lives in fields (_params, myLog, strServerName, objConn,
    /// strDynamicConditionForCustomers, _bStatusChanged). ReadDataEntry and WriteDataEntry
    /// overwrite several of them on every call, so calls that share one instance see each other's
    /// values.
    /// </summary>
    public class U87XSCM : UFIDA.Retail.BackendSystem.IBackendSystem
    {
        /// <summary>
        /// RSA public key in the XML key format read by RSACryptoServiceProvider.FromXmlString;
        /// RMToken encrypts the token text with it on every request.
        /// </summary>
        private const string publicKey = "<RSAKeyValue><Modulus>t3Nvm7SaiU/NqbOPMzEq6lyilaStC1lPKaSnZpQvMtz+L7NWDTj1Ud18UlyUvMw0pomXGLTnqkuRnPULb0UZMd+aZ14KWnBtDwRYlgJkeQFxgF12AuOnwDJl/h6hmhEwq4hGt/LgkcaZtPyBysQ49gUJ4wz2WVlgXphpdtYLhnk=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
        #region 常量定义
        // RM下载零售标示
        const string C_EAI_INTERFACE_MODIFYQUERYFLAG = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='stmodifyqueryflag' docid='' proc='Add' codeexchanged='' exportneedexch='' paginate='0' display='上传零售接受标识' " +
                " family='库存管理' " +
                " dynamicdate='{1}' " +
                " from_account='lsfx' " +
                " accesss_token='{2}'" +
                ">" +
                "<stmodifyqueryflag/>" +
                "</ufinterface>";

        //EAI接口 
        const string C_EAI_INTERFACE = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' " +
                "[maxdataitems] paginate='0' timestamp='{4}' bwholebilltrans='' dynamicdate='{5}' nodeleted='1' " +
                " from_account='lsfx' " +
                " accesss_token='{6}'" +
                "></ufinterface>";

        //现存量份数
        const string C_EAI_INTERFACE_CONDITIONQUERY_STOCKS = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' " +
                " source='RM' receiver='u8' roottag='{1}' returnCompress='y' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' paginate='0' timestamp='{4}' " +
                "dynamicdate='{5}' bwholebilltrans='' family='库存管理' from_account='lsfx' " +
                " accesss_token='{8}'" +
                ">" +
                "<currentstock name='库存现存量' code='{6}' importfile='' exportfile='' bincrementout='n' bquerypos ='1' >"+
                " <field display='库存代码' name='cwhcode' value='{7}' operation='=' logic=''/>" +
                "</currentstock>" +
                "</ufinterface>";
        
        //客户档案
        const string C_EAI_INTERFACE_CONDITIONQUERY_CUSTOMERS
            = "<?xml version='1.0' encoding='utf-8'?>" +
            "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' " +
            "  returnCompress='y' " +
            " [maxdataitems] docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' nodeleted='1' cfields='ccuscode,ccusname,cdccode,ccusabbname,ccusaddress,ccuspostcode,ccusphone,ctrade,ccusemail,ccusperson,ccushand,ccusfax,bshop{8}' childtable='CusDeliverAdd:caddcode,cdeliveradd,cdeliverunit,cofficephone,ccontactname,cmobilephone,cemail,czipcode' paginate='0' timestamp='{4}' dynamicdate='{5}' bwholebilltrans=''" +
            " from_account='lsfx' " +
            " accesss_token='{9}'" +
            ">" +
            "<customer name='客户档案' code='{0}' importfile='' exportfile='' bincrementout='{6}'>" +
            "<field display='是否门店'  name='bshop' operation='&lt;&gt;' value='0' logic='and'/>" +
            "{7}" +
            "</customer>" +
            "</ufinterface>";

        //业务员档案

        const string C_EAI_INTERFACE_CONDITIONQUERY_EMPLOYEE 
            = "<?xml version='1.0' encoding='utf-8'?>" +
            "<ufinterface sender='{0}' " +
            " source='RM' receiver='u8' roottag='{1}'  " +
            " returnCompress='y' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' nodeleted='1' paginate='0' timestamp='{4}' " +
            "dynamicdate='{5}' bwholebilltrans=''" +
            " from_account='lsfx' " +
            " accesss_token='{7}'" +
            ">" +
            "<v_aa_hr_hi_person " +
            "importfile='' exportfile='' code='{0}' bincrementout='{6}'>" +
            "<field display='是否业务员' name='bpsnperson' value='1' operation='=' logic='and'/>" +
            "<field display='是否门店标示' name='bpsnshop' value='1' operation='=' logic=''/>" +
            "</v_aa_hr_hi_person>" +
            "</ufinterface>";

        //自定义项组档案
        const string C_EAI_INTERFACE_CONDITIONQUERY_USERDEF = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' " +
                " source='RM' receiver='u8' roottag='{1}' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' paginate='0' timestamp='{4}' " +
                "dynamicdate='{5}' bwholebilltrans='' nodeleted='1'" +
                " from_account='lsfx' " +
                " accesss_token='{7}'" +
                ">" +
                "<userdef importfile='' exportfile='' code='{0}' bincrementout='{6}'>" +
                "<field display='自定义项分类' name='cClass' value='存货' operation='=' logic='and ('/>" +
                "<field display='下载自定义项' name='cItem' value='自定义项%' operation='like' logic='or'/>" +
                "<field display='下载自定义项' name='cItem' value='扩展自定义项%' operation='like' logic=') '/>" +
                "</userdef>" +
                "</ufinterface>";

        //存货档案_物料清单
		const string C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_1210 = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' " +
                " returnCompress='y' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' " +
                " nodeleted='1' " +
                " [maxdataitems] " +
                " paginate='100' needpaginate='y'" +
                " timestamp='{4}' dynamicdate='{5}'" +
                " bwholebilltrans='' cfields='cinvaddcode,cbarcode,binvquality,imassdate,cmassunit,binvbatch,bserial,fretailprice,bconfigfree1,bconfigfree2,bconfigfree3,bconfigfree4,bconfigfree5,bconfigfree6,bconfigfree7,bconfigfree8,bconfigfree9,bconfigfree10,bfree1,bfree2,bfree3,bfree4,bfree5,bfree6,bfree7,bfree8,bfree9,bfree10,cinvcode,cinvname,cshopunit,ccomunitcode,caddress,irecipebatch,cinvccode,iinvsprice,cinvstd,caddress,bservice,dedate,cinvdefine1,cinvdefine2,cinvdefine3,cinvdefine4,cinvdefine5,cinvdefine6,cinvdefine7,cinvdefine8,cinvdefine9,cinvdefine10,cinvdefine11,cinvdefine12,cinvdefine13,cinvdefine14,cinvdefine15,cinvdefine16'" +
                " from_account='lsfx' " +
                " accesss_token='{8}'" +
                ">" +
                "<inventory name='存货档案' code='{0}' importfile='' exportfile='' bincrementout='{6}'>" +
                "{7}<field display='计量单位组类别' name='iGroupType' operation='&lt;&gt;' value='2' logic='and'/>" +
                "<field display='是否ATO模型' name='bATOModel' operation='=' value='0' logic='and'/>" +
                "<field display='是否PTO模型' name='bPTOModel' operation='=' value='0' logic='and'/>" +
                "<field display='是否折扣' name='bInvType' operation='=' value='0' logic='and'/>" +
                "<field display='出库跟踪入库' name='bTrack' operation='=' value='0' logic='and'/>" +
                "<field display='是否退货检验' name='bBackInvDT' operation='=' value='0' logic='and ('/>" +
                "<field display='是否内销' name='bSale' operation='=' value='1' logic='or'/>" +
                "<field display='是否自制' name='bSelf' operation='=' value='1' logic=') and ' />" +
                "<field display='是否发货检验' name='bOutInvDT' operation='=' value='0' logic=''/>" +
                "</inventory>" +
				 "</ufinterface>";
        
		//存货档案_存货档案
        const string C_EAI_INTERFACE_CONDITIONQUERY_ITEMS = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' " +
                " returnCompress='y' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' " +
                " nodeleted='1' " +
                " [maxdataitems] " +
                " paginate='0' needpaginate='y'" +
                " timestamp='{4}' dynamicdate='{5}'" +
                " bwholebilltrans='' cfields='cinvaddcode,cbarcode,binvquality,imassdate,cmassunit,binvbatch,bserial,fretailprice,bconfigfree1,bconfigfree2,bconfigfree3,bconfigfree4,bconfigfree5,bconfigfree6,bconfigfree7,bconfigfree8,bconfigfree9,bconfigfree10,bfree1,bfree2,bfree3,bfree4,bfree5,bfree6,bfree7,bfree8,bfree9,bfree10,inventory.cinvcode,cinvname,cshopunit,ccomunitcode,caddress,irecipebatch,cinvccode,iinvsprice,cinvstd,caddress,bservice,dedate,itaxrate,cinvdefine1,cinvdefine2,cinvdefine3,cinvdefine4,cinvdefine5,cinvdefine6,cinvdefine7,cinvdefine8,cinvdefine9,cinvdefine10,cinvdefine11,cinvdefine12,cinvdefine13,cinvdefine14,cinvdefine15,cinvdefine16,{9}bProcessProduct,bProcessMaterial,bCoupon,bStoreCard'" +
                " from_account='lsfx' " +
                " accesss_token='{8}'" +
                ">" +
                "<inventory name='存货档案' code='{0}' importfile='' exportfile='' bincrementout='{6}'>" +
                "{7}<field display='计量单位组类别' name='iGroupType' operation='&lt;&gt;' value='2' logic='and'/>" +
                "<field display='是否ATO模型' name='bATOModel' operation='=' value='0' logic='and'/>" +
                "<field display='是否PTO模型' name='bPTOModel' operation='=' value='0' logic='and'/>" +
                "<field display='是否折扣' name='bInvType' operation='=' value='0' logic='and'/>" +
                "<field display='出库跟踪入库' name='bTrack' operation='=' value='0' logic='and'/>" +
                "<field display='是否退货检验' name='bBackInvDT' operation='=' value='0' logic='and ('/>" +
                "<field display='是否内销' name='bSale' operation='=' value='1' logic='or'/>" +
                "<field display='是否自制' name='bSelf' operation='=' value='1' logic=') and ' />" +
                "<field display='是否发货检验' name='bOutInvDT' operation='=' value='0' logic=''/>" +
                "</inventory>" +
				 "</ufinterface>";
 		//销售出库单_发货单
        const string C_EAI_INTERFACE_CONDITIONQUERY_SALEOUT = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' " +
                "paginate='0' timestamp='{4}' dynamicdate='{5}' display='入库单' family='库存管理'" +
                " from_account='lsfx' " +
                " accesss_token='{9}'" +
                "><stsaleoutvouch " +
                " unmodify='y'" +
                " name='销售出库单' " +
                " importfile='' exportfile='' code='{0}' bincrementout='{6}' >" +
                "<field display='客户编码' name='ccuscode' operation='=' value='{8}' logic='and'/>" +
                "<field display='发货地址编码' name='caddcode' operation='=' value='{7}' logic=''/>" +
                "</stsaleoutvouch>" +
                "</ufinterface>";
        
        //其他入库单_入库单
        const string C_EAI_INTERFACE_CONDITIONQUERY_STOREIN = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' " +
                "paginate='0' timestamp='{4}' dynamicdate='{5}' display='入库单' family='库存管理' " +
                " from_account='lsfx' " +
                " accesss_token='{8}'" +
                "><stotherinvouch " +
                " unmodify='y' " +
                " name='其他入库单' " +
                " importfile='' exportfile='' code='{0}' bincrementout='{6}'>" +
                "<field display='仓库' name='cwhcode' operation='=' value='{7}' logic=''/>" +
                "</stotherinvouch>" +
                "</ufinterface>";
        //调拨申请单
        const string C_EAI_INTERFACE_CONDITIONQUERY_STOREOUT = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='{1}' docid='{2}' proc='{3}' codeexchanged='' exportneedexch='' " +
                "paginate='0' timestamp='{4}' dynamicdate='{5}' display='调拨申请单' family='库存管理' " +
                " from_account='lsfx' " +
                " accesss_token='{8}'" +
                "><apptransvouch " +
                " unmodify='y' " +
                " name='调拨申请单' " +
                " importfile='' exportfile='' code='{0}' bincrementout='{6}'>" +
                "<field display='仓库' name='cowhcode' operation='=' value='{7}' logic=''/>" +
                "</apptransvouch>" +
                "</ufinterface>";
 
        //存货档案_存货结构
        const string C_EAI_INTERFACE_CONDITIONQUERY_ITEMALLOTANALYSIS = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='inventory' returnCompress='n' docid='{1}' proc='{2}' codeexchanged=''  nodeleted='1'  [maxdataitems] exportneedexch='' paginate='0' timestamp='{3}' " +
                "dynamicdate='{4}' display='存货档案' family='基础档案' cfields='cinvcode' childtable='Bas_Part:invcode,free1,free2,free3,free4,free5,free6,free7,free8,free9,free10,bvirtual' flag='bas_part'" +
                " from_account='lsfx' " +
                " accesss_token='{6}'" +
                ">" +
                "<inventory name='存货档案' code='{0}' importfile='' exportfile='' bincrementout='{5}'>" +
                "<field display='计量单位组类别' name='iGroupType' operation='&lt;&gt;' value='2' logic='and'/>" +
                    "<field display='是否ATO模型' name='bATOModel' operation='=' value='0' logic='and'/>" +
                    "<field display='是否PTO模型' name='bPTOModel' operation='=' value='0' logic='and'/>" +
                    "<field display='是否折扣' name='bInvType' operation='=' value='0' logic='and'/>" +
                    "<field display='出库跟踪入库' name='bTrack' operation='=' value='0' logic='and'/>" +
                    "<field display='是否应税劳务' name='bService' operation='=' value='0' logic='and'/>" +
                    "<field display='是否退货检验' name='bBackInvDT' operation='=' value='0' logic='and ('/>" +
                    "<field display='是否内销' name='bSale' operation='=' value='1' logic='or'/>" +
                    "<field display='是否自制' name='bSelf' operation='=' value='1' logic=') and '/>" +
                    "<field display='是否发货检验' name='bOutInvDT' operation='=' value='0' logic=''/>" +
                    "</inventory>" +
                "</ufinterface>";

        //BOM清单
        const string C_EAI_INTERFACE_CONDITIONQUERY_BOM = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' receiver='u8' roottag='Bom' docid='{1}' proc='{2}' codeexchanged='' exportneedexch='' paginate='0' timestamp='{3}' " +
                "dynamicdate='{4}'" +
                " from_account='lsfx' " +
                " accesss_token='{6}'" +
                "><Bom bincrementout='{5}'>" +
                "<field display='起始时间戳' name='ufts' operation='&gt;' value='{3}' logic='' preserved='y'/>" +
                "</Bom></ufinterface>";

        //存货图片
        const string C_EAI_INTERFACE_CONDITIONQUERY_ITEMIMAGE = "<?xml version='1.0' encoding='utf-8'?>" +
               "<ufinterface sender='{0}' " +
               " source='RM' receiver='u8' roottag='{1}'" +
               " docid='{2}' proc='{3}' codeexchanged='' exportneedexch=''" +
               " [maxdataitems] paginate='100' needpaginate='y' timestamp='{4}'" +
               " dynamicdate='{5}' bwholebilltrans=''" +
               " from_account='lsfx' " +
               " accesss_token='{8}'" +
               ">" +
               "<aa_picture name='存货图片' code='{0}' importfile='' exportfile='' bincrementout='{6}'> {7}"+
               "<field display='计量单位组类别' name='iGroupType' operation='&lt;&gt;' value='2' logic='and'/>" +
               "<field display='是否ATO模型' name='bATOModel' operation='=' value='0' logic='and'/>" +
               "<field display='是否PTO模型' name='bPTOModel' operation='=' value='0' logic='and'/>" +
               "<field display='是否折扣' name='bInvType' operation='=' value='0' logic='and'/>" +
               "<field display='出库跟踪入库' name='bTrack' operation='=' value='0' logic='and'/>" +
               "<field display='是否退货检验' name='bBackInvDT' operation='=' value='0' logic='and ('/>" +
               "<field display='是否内销' name='bSale' operation='=' value='1' logic='or'/>" +
               "<field display='是否自制' name='bSelf' operation='=' value='1' logic=') and '/>" +
               "<field display='是否发货检验' name='bOutInvDT' operation='=' value='0' logic=''/>" +
               "</aa_picture>" +
               "</ufinterface>";
        
        //SQL执行接口
        const string C_EAI_INTERFACE_CONDITIONQUERY_SQLEXE = "<?xml version='1.0' encoding='utf-8'?>" +
                "<ufinterface sender='{0}' source='RM' returnCompress='y' receiver='u8' roottag='SQLEXE' docid='' proc='{1}' codeexchanged='' exportneedexch='' paginate='0' timestamp='{2}' " +
                "bwholebilltrans='' dynamicdate='{3}' " +
                " from_account='lsfx' " +
                " accesss_token='{5}'" +
                ">" +
                "<sql value='{4}'/>" +
                "</ufinterface>";

        //工作项
        const string C_WorkSet = "workset";
        /// <summary>
        /// Names that DoWorkSet and SetWorkItemAttribute use on the upload document: each child
        /// element named workitem is one package to post, and the status and message attributes
        /// record the outcome of its post.
        /// </summary>
        const string C_WorkItem = "workitem";
        const string C_WorkItem_Status = "status";
        const string C_WorkItem_MonStatus = "monStatus";
        const string C_WorkItem_Message = "message";
        /// <summary>
        /// Only this status value makes SetWorkItemAttribute remove the element from the document.
        /// DoWorkSet also counts an item that already carries it as succeeded and removes it
        /// instead of posting it again.
        /// </summary>
        const string C_WorkItem_Status_Succeeded = "processed";
        /// <summary>
        /// Written together with a message attribute when a post returns a transport error or a
        /// reply that CheckSucceeded rejects.
        /// </summary>
        const string C_WorkItem_Status_Failed = "processfailed";
        /// <summary>
        /// DoWorkSet writes this for a workitem element that has no child nodes, and counts it as a
        /// failure.
        /// </summary>
        const string C_WorkItem_Status_DataError = "dataerror";
        const string C_WorkItem_TimeStamp = "lastprocessed";
        #endregion
        /// <summary>
        /// Both values are fixed by the constructor; the name is returned by ApplicationSystemName.
        /// </summary>
        private string m_strAppSysName;
        private string m_strAppSysID;
        /// <summary>
        /// Configuration table set by the host through Params. Every entry point reads keys such as
        /// ServerName, AccountID, EAICode and XslPath from it. The XSLT helpers receive the whole
        /// table, and the paged overload of TansformDataToFile adds a currentPage key to it.
        /// </summary>
        private System.Collections.Hashtable _params;

        /// <summary>
        /// SQL Server connection string used by OpenConnectionObject, by the XSLT extension object
        /// and by the DataMonitor calls for snapshots and export marks.
        /// </summary>
        private string m_backConnection;
        private string m_cdxsConnection;
        /// <summary>
        /// Replaced by a new SqlConnection on every OpenConnectionObject call; only the inventory
        /// branch of GetEAIInterface opens and closes it.
        /// </summary>
        SqlConnection objConn;
        /// <summary>
        /// Created by ReadDataEntry or WriteDataEntry only when LogEnabled is exactly "true", and
        /// every logging call checks for null first. It is never reset to null, so a log created by
        /// an earlier call stays in use.
        /// </summary>
        DataItemLog myLog=null;
        /// <summary>
        /// Extra column list spliced into the cfields attribute of the customer query (template
        /// slot {8}). ReadDataEntry sets it from BackSystemVersion before GetEAIInterface runs, so
        /// the order of those two steps matters.
        /// </summary>
        string strDynamicConditionForCustomers = string.Empty;

        //现实文化行为
        string uiCultureName = "zh-CN";

        //ERP服务器网站
        string strServerName = string.Empty;

        //数据有变动时提交
        bool _bStatusChanged = false;

        #region  构造
        public U87XSCM()
        {
            // These identifiers are assigned only here and never change afterwards.
            m_strAppSysID = "{8C6729EA-B9BF-42b6-AB28-35851B3648D4}";
            m_strAppSysName = "U8ERP供应链";
        }
        #endregion


        #region 接口

        /// <summary>
        /// Writes the work-item document, with succeeded items already removed and failed ones
        /// marked, back to the data file, but only when something changed since the last save. A
        /// failed save is swallowed.
        /// </summary>
        private void SaveStatus(string strDataFilePath, XmlDocument oXmlData)
        {
            if (_bStatusChanged)
            {
                try
                {
                    oXmlData.Save(strDataFilePath);
                }
                catch
                {
                }
                // Cleared even when Save threw, so a failed write is not retried unless later
                // changes set the flag again.
                _bStatusChanged = false;
            }
        }
        #region EAI数据接口
        //框架 获取EAI接口HTTP请求(更新时间戳 M)
        private string GetEAIInterface(string sName, string sRegisterCode, string sLastReturnValue, string sOper,string strAccount)
        {
            // Builds the request XML for data item sName by filling one template with
            // string.Format, and returns null for an empty name; ReadDataEntry turns that null
            // into an exception. Placeholder numbers differ between templates, so each case passes
            // its own argument list. The [maxdataitems] marker that some templates contain is
            // replaced later by ReadDataEntry.
            if (sName == null || sName.Length <= 0)
                return null;
            // The register code (EAICode) is used as the sender attribute and, in most templates,
            // as the code attribute of the query element.
            string documentID = sRegisterCode;
            string strTime = string.Empty;
            string sDyDate = string.Empty; //最后操作时间
            string strTmsp = sLastReturnValue;
            // The stored value is either a plain timestamp or "timestamp;lastquerydate", as
            // CheckSucceeded builds it. Example: "T;D" splits into two parts, giving sDyDate "T"
            // plus a dModifyDate >= D filter field. Any other part count, such as a single "T" or
            // "A;B;C", keeps the whole string as sDyDate with no date filter.
            string[] strTmspValues = strTmsp.Split(';');
            string strLastDate = string.Empty ;
            if (strTmspValues.Length == 2)
            {
                sDyDate = strTmspValues[0];
                // This filter only takes effect in templates with a {7} slot inside the query
                // element: inventory (both versions), customer and aa_picture.
                strLastDate = string.Format("<field display='最后修改时间' name='dModifyDate' operation='>=' value='{0}' logic='and'/>", strTmspValues[1]);
            }
            else
            {
                sDyDate = sLastReturnValue;
            }

            // A fresh token is made for each request.
            string accessToken = RMToken();

            // The current time goes into the dynamicdate attribute. The stored timestamp (sDyDate)
            // goes into the timestamp attribute ({4} in most templates), and its emptiness decides
            // bincrementout.
            string strLastAccessDate = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");

            string C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = "";
            // In every case that passes a "n"/"y" flag, "n" (empty sDyDate) asks for a full
            // download and "y" asks for an incremental one.
            switch (sName)
            {
                // The stock template filters by the WhCode parameter and has bincrementout fixed
                // to 'n', so this query always returns the full current stock for the warehouse.
                // documentID fills both sender and code.
                case "currentstock":
                    C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_STOCKS;
                    return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                        sDyDate, strLastAccessDate, documentID, _params["WhCode"], accessToken);

                case "inventory":
                    {
                        // Reads a field list from a database function for the account. The newer
                        // template puts strFchrName ({9}) directly before bProcessProduct in
                        // cfields, so a non-empty result has to carry its own trailing comma to
                        // keep the list well formed.
                        string errInv = string.Empty;
                        string strFchrName = "";
                        // An open failure only lands in errInv and is logged; the command below
                        // still runs on objConn.
                        OpenConnectionObject(ref errInv);
                        if (errInv != string.Empty)
                        {
                            if (myLog != null)
                                myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error, "数据连接失败", errInv);
                        }
                        SqlCommand cmdExUserDefName = new SqlCommand("SELECT dbo.f_U8RM_ExUserDefName(@Account) as fchrName", objConn);
                        // The account ID goes in as a SQL parameter, and null becomes an empty
                        // string.
                        cmdExUserDefName.Parameters.AddWithValue("@Account", strAccount ?? string.Empty);
                        IDataReader dr = cmdExUserDefName.ExecuteReader();
                        // The reader is closed right after the first row; the check below covers
                        // the case where no row came back.
                        if (dr.Read())
                        {
                            strFchrName = dr["fchrName"].ToString();
                            dr.Close();
                        }
                        if (dr != null && !dr.IsClosed)
                        {
                            dr.Close();
                        }
                        // The connection is closed before the version check, so it is only held
                        // open for the function call.
                        CloseConnectionObject(ref errInv);

                        // 12.5 applies only when BackSystemVersion is absent or empty.
                        // double.TryParse writes 0 on failure, so an unparsable value becomes 0
                        // and selects the older template.
                        double version = 12.5;

                        if (_params.Contains("BackSystemVersion"))
                        {
                            if (_params["BackSystemVersion"].ToString() != string.Empty) double.TryParse(_params["BackSystemVersion"].ToString(), out version);
                        }
                        // Example: "12.10" parses to 12.1 and takes the older template, which
                        // pages 100 rows and whose cfields lack itaxrate, the extra field list and
                        // the four process/coupon/store card flags. "13.0" takes the newer
                        // template, which pages 0 rows and qualifies cinvcode with the inventory
                        // table.
                        if (version <= 12.1)
                        {
                            C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_1210;
                            // The older template has no {9} slot, so strFchrName is read but not
                            // sent on this branch.
                            return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                                sDyDate, strLastAccessDate, sDyDate.Trim().Length == 0 ? "n" : "y", strLastDate, accessToken);
                        }
                        else
                        {
                            C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_ITEMS;
                            return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                                sDyDate, strLastAccessDate, sDyDate.Trim().Length == 0 ? "n" : "y", strLastDate, accessToken, strFchrName);
                        }
                    }
                // Slot {8} carries the version-dependent extra customer columns and {9} the token;
                // the template also asks for delivery addresses as a child table.
                case "customer":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_CUSTOMERS;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, (sDyDate.Trim().Length == 0) ? "n" : "y", strLastDate,
                            strDynamicConditionForCustomers, accessToken);
                    }
                // The template fixes the person filter to the salesperson and shop flags, so only
                // the incremental flag and the token vary here.
                case "v_aa_hr_hi_person":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_EMPLOYEE;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, (sDyDate.Trim().Length == 0) ? "n" : "y", accessToken);
                    }
                // Slot {7} (AddressCode) filters the delivery address code and {8} (Customer)
                // filters the customer code; both come straight from _params.
                case "stsaleoutvouch":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_SALEOUT;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, sDyDate.Trim().Length == 0 ? "n" : "y", _params["AddressCode"],
                            _params["Customer"], accessToken);
                    }
                // WhCode becomes the warehouse filter (cwhcode) of the other-inbound voucher
                // query.
                case "stotherinvouch":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_STOREIN;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, sDyDate.Trim().Length == 0 ? "n" : "y", _params["WhCode"], accessToken);
                    }
                // Here WhCode filters cowhcode, the outgoing warehouse field of the transfer
                // request.
                case "apptransvouch":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_STOREOUT;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, sDyDate.Trim().Length == 0 ? "n" : "y", _params["WhCode"], accessToken);
                    }
                // This template has roottag fixed and no sName slot, so every later argument
                // shifts one place left compared with the other cases: {1} docid, {2} proc, {3}
                // timestamp, {4} dynamicdate, {5} flag, {6} token.
                case "itemallotanalysis":
                    {
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMALLOTANALYSIS, documentID, strTime, sOper,
                            sDyDate, strLastAccessDate, (sDyDate.Trim().Length == 0) ? "n" : "y", accessToken);
                    }
                case "userdef":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_USERDEF;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, (sDyDate.Trim().Length == 0) ? "n" : "y", accessToken);
                    }
                // Uses the same shifted numbering. The stored timestamp also becomes a ufts > {3}
                // filter field, so an empty timestamp sends an empty comparison value.
                case "Bom":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_BOM;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, strTime, sOper,
                            sDyDate, strLastAccessDate, (sDyDate.Trim().Length == 0) ? "n" : "y", accessToken);
                    }

                // The picture query pages 100 rows and carries the same item filters as the
                // inventory queries, plus the optional dModifyDate field in {7}.
                case "aa_picture":
                    {
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_ITEMIMAGE;
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                            sDyDate, strLastAccessDate, (sDyDate.Trim().Length == 0) ? "n" : "y",strLastDate, accessToken);
                    }

                // Builds a SQL statement for the SQLEXE interface instead of a filtered template.
                // The first SELECT lists each unit of an item's unit group with rate = shop-unit
                // rate / unit rate, using cComUnitCode when cShopUnit is null. Example: a group
                // with rates 1 and 12 and shop unit rate 12 gives 12 for the base unit and 1 for
                // the shop unit. The second SELECT adds one row with rate 1 for items whose group
                // has iGroupType 0.
                case "ItemUnit":
                    {
                        string Units= "SELECT i.cInvCode,c.cComunitCode,c.bMainUnit,c2.iChangRate/c.iChangRate AS iChangRate FROM Inventory i "
                            + "INNER JOIN ComputationUnit c on i.cGroupcode=c.cGroupCode "
                            + "LEFT JOIN  ComputationUnit c2 ON i.cGroupcode=c2.cGroupCode AND ISNULL(i.cShopUnit,i.cComUnitCode)=c2.cComUnitCode WHERE c.iChangRate IS NOT NULL "
                            + "AND i.igrouptype != 2 and  i.bATOModel = 0 and i.bPTOModel = 0 and i.bInvType = 0 "
                            +"and i.bTrack = 0 and i.bBackInvDT = 0 and (  i.bSale = 1 or i.bSelf = 1 ) and  i.bOutInvDT = 0 ";
                        // With a stored timestamp, only rows whose item or unit pubufts is greater
                        // than it are returned. The timestamp text goes into the SQL as-is, so it
                        // has to be a value the server can compare with pubufts.
                        if (sDyDate.Trim().Length > 0) Units += string.Format("AND (i.pubufts>{0} OR c.pubufts>{0}) ", sDyDate);
                        Units += "UNION ALL SELECT i.cInvCode,ISNULL(i.cShopUnit,i.cComUnitCode) AS cComunitCode,1 AS bMainUnit,1 AS iChangRate FROM Inventory i " 
                            + "INNER JOIN ComputationGroup c ON i.cGroupcode = c.cGroupcode WHERE  c.iGroupType=0 AND i.igrouptype != 2 "
                            + "and  i.bATOModel = 0 and i.bPTOModel = 0 and i.bInvType = 0 and i.bTrack = 0 and i.bBackInvDT = 0 and (  i.bSale = 1 or i.bSelf = 1 ) and  i.bOutInvDT = 0 ";
                        if (sDyDate.Trim().Length > 0) Units += string.Format("AND (i.pubufts>{0} OR c.pubufts>{0})", sDyDate);
                        // SQLEXE numbering: {0} sender, {1} proc, {2} timestamp, {3} dynamicdate,
                        // {4} SQL text, {5} token. documentID appears only as sender.
                        C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_SQLEXE;
                        // The SQL text ends up inside a single-quoted XML attribute. Any quote
                        // inside it must already be escaped, as the EinvoiceOrg query does with
                        // &apos;.
                        return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sOper, sDyDate, strLastAccessDate, Units, accessToken);
                        
                    }
                // Both templates below are the same text; only the arguments differ. With a
                // warehouse code the request filters by cwhcode and leaves cstorecode empty.
                // Otherwise it passes the empty or null WhCode together with the StoreCode
                // parameter. Here {2} is the stored timestamp and {3} the current time.
                case "ECvouch":
                    if(_params["WhCode"]!=null&&_params["WhCode"].ToString().Length > 0)
					{
						string sqlone = "<?xml version='1.0' encoding='utf-8'?> \r\n" +
						"                                <ufinterface roottag='eb_trade_o2o' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='{1}' timestamp='{2}' dynamicdate='{3}'  from_account='lsfx'  accesss_token='{6}'> \r\n" +
						"                                <eb_trade_o2o> \r\n" +
						"                                <field starttime='' endtime='' receiver_name='' receiver_mobile='' tid='' buyer_nick='' cinvcode='' autoid='' cwhcode='{4}' cstorecode='{5}'/> \r\n" +
						"                                </eb_trade_o2o> \r\n" +
						"                                </ufinterface>";
						return string.Format(sqlone, documentID, sOper, sDyDate, strLastAccessDate, _params["WhCode"], "",accessToken);
					}
					else
					{
						string sqltwo = "<?xml version='1.0' encoding='utf-8'?> \r\n" +
						"                                <ufinterface roottag='eb_trade_o2o' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='{1}' timestamp='{2}' dynamicdate='{3}'  from_account='lsfx'  accesss_token='{6}'> \r\n" +
						"                                <eb_trade_o2o> \r\n" +
						"                                <field starttime='' endtime='' receiver_name='' receiver_mobile='' tid='' buyer_nick='' cinvcode='' autoid='' cwhcode='{4}' cstorecode='{5}'/> \r\n" +
						"                                </eb_trade_o2o> \r\n" +
						"                                </ufinterface>";
						return string.Format(sqltwo, documentID, sOper, sDyDate, strLastAccessDate, _params["WhCode"],_params["StoreCode"], accessToken);
					}
                // A fixed query with no incremental condition, so sDyDate only fills the timestamp
                // attribute.
                case "EinvoiceOrg":
                    // &apos; is used in place of a SQL quote because the text is placed inside a
                    // single-quoted XML attribute.
                    string strEinvoicOrg = "SELECT cFcrNum,cSalerTaxRegNo,cSalerName,cSalerBankName,cSalerAddrPhone  from TI_v_FcrSet where cFcrNum != &apos;&apos;"; ;
                    C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE_CONDITIONQUERY_SQLEXE;
                    return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sOper, sDyDate, strLastAccessDate, strEinvoicOrg, accessToken);
                // Any other name falls back to the generic template, which has no filter element
                // and keeps the [maxdataitems] marker for ReadDataEntry.
                default:
                    C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format = C_EAI_INTERFACE;
                    return string.Format(C_EAI_INTERFACE_CONDITIONQUERY_ITEMS_Format, documentID, sName, strTime, sOper,
                        sDyDate, strLastAccessDate, accessToken);
            }
        }

        //ReadDataEntry 辅助性函数
        //框架 创建新文件夹
        private void MakeDirectoryForPage(string targetDirectory)
        {
            // Prepares the folder that receives Page{n}.xml files. It creates the folder if
            // missing; otherwise it deletes every file directly inside it, leaving subfolders
            // alone, so pages from an earlier run are not mixed in. ReadDataEntry passes the data
            // file path minus its last four characters, e.g. "item.xml" gives "item".
            if (!Directory.Exists(targetDirectory))
            {
                Directory.CreateDirectory(targetDirectory);
            }
            else
            {
                string[] files = Directory.GetFiles(targetDirectory);

                foreach (string file in files)
                {
                    File.Delete(file);
                }
            }
        }
        /// <summary>
        /// Publishes the page number to the stylesheet through _params["currentPage"] before
        /// delegating. The key stays in _params after the call, so later transforms see the last
        /// page number.
        /// </summary>
        private void TansformDataToFile(string sData, string sXslPath, string sXslFile, string targetFile, int currentPage)
        {
            if (_params.ContainsKey("currentPage"))
            {
                _params["currentPage"] = currentPage;
            }
            else
            {
                _params.Add("currentPage", currentPage);
            }
            TansformDataToFile(sData, sXslPath, sXslFile, targetFile);
        }
        //框架 转换数据文件 
        private void TansformDataToFile(string sData, string sXslPath, string sXslFile, string targetFile)
        {
            // Returns without writing anything on empty data, unset path settings or a missing
            // stylesheet, so the caller gets no error and no file in those cases.
            if (string.IsNullOrEmpty(sData)) return;
            if (sXslPath == null || null == sXslFile) return;
            // The stylesheet path is resolved under the application base directory; Path.Combine
            // keeps the second part unchanged when it is rooted.
            string xslFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                Path.Combine(sXslPath, sXslFile));
            if (!File.Exists(xslFile)) return;

            // The extension object is initialized with BackConnection and passed to XsltHelper
            // along with _params.
            XslExtObjectForSCM xslObj = new XslExtObjectForSCM();

            try
            {
                xslObj.Init(BackConnection);
                XsltHelper.TransformDataToFile(sData, xslFile, _params, xslObj, targetFile);
            }
            catch (Exception e)
            {
                // The failure is written to the Windows event log, then rethrown wrapped with the
                // original exception as InnerException, so ReadDataEntry's catch reports it.
                System.Diagnostics.EventLog.WriteEntry("转换错误", e.Message);
                throw new Exception( "转换数据错误:"+ e.Message,e );
            }
        }
        //框架 转换数据
        private string TansformData(string sData, string sXslPath, string sXslFile)
        {
            // Returns null for empty input, unset path settings or a missing stylesheet. Otherwise
            // it returns the transformed XML text produced by XsltHelper.
            if (sData == null || sData.Length <= 0) return null;
            if (sXslPath == null || null == sXslFile) return null;
            string xslFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                Path.Combine(sXslPath, sXslFile));
            if (!File.Exists(xslFile)) return null;
            XslExtObjectForSCM xslObj = new XslExtObjectForSCM();
            string strReturn = null;
            try
            {
                xslObj.Init(BackConnection);
                strReturn = XsltHelper.TransformData(sData, xslFile, _params, xslObj);
            }
            catch (Exception ex)
            {
                System.Diagnostics.EventLog.WriteEntry("TansformDataInner", ex.Message);
                throw ex;
            }
            finally
            {
                // Release runs whether or not the transform threw.
                xslObj.Release();
            }
            return strReturn;
        }

        //框架 转换为可视XML格式
        private string FormateToXml(string strMsg)
        {
            // Escapes a server message so it can be stored as XML text. It drops one leading
            // newline, then replaces & first so the entities added for < and > are not escaped
            // again. Example: "a<b&c" becomes "a<b&amp;c" and then "a&lt;b&amp;c".
            if (strMsg.StartsWith(Environment.NewLine))
            {
                strMsg = strMsg.Substring(Environment.NewLine.Length);
            }
            strMsg = strMsg.Replace("&","&amp;").Replace("<", "&lt;").Replace(">", "&gt;");
            return strMsg;
        }
        #endregion

        #region WriteDataEntry 辅助性函数
        //成功错误判断
        private bool CheckSucceeded(ref string sData, ref bool bFailed, ref string sDes)
        {
            // Judges the reply to one upload package. Success needs the root's roottag to be
            // "return" (any case) and its first child to be an item element with succeed="0".
            // Otherwise sDes gets the server's dsc with the code appended, e.g. dsc "bad code" and
            // succeed "3" give "bad code(3)". A resource message is used when dsc is empty or the
            // reply is empty, unparsable or shaped differently.
            bool bSucceeded = false;
            // bFailed starts true and becomes false only on the success branch, so it is always
            // the opposite of the return value.
            bFailed = true;
            sDes = string.Empty;
            if (sData == null || sData.Length <= 0)
            {
                sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0004;
                return bSucceeded;
            }
            #region 检查U8返回结果的合法性
            XmlDocument oXmlData;
            oXmlData = new XmlDocument();
            try
            {
                oXmlData.LoadXml(sData);
                // GetAttribute returns an empty string for an absent roottag, which falls into the
                // invalid-reply message below.
                if (oXmlData.DocumentElement.GetAttribute("roottag").ToLower().Equals("return"))
                {
                    // Only the first child is inspected; any further items in the reply are
                    // ignored.
                    XmlElement oE = oXmlData.DocumentElement.FirstChild as XmlElement;
                    if (null != oE)
                    {
                        if (oE.Name.ToLower().Equals("item"))
                        {
                            string sKey = oE.GetAttribute("key");
                            string sSucceed = oE.GetAttribute("succeed");
                            string sDsc = oE.GetAttribute("dsc");
                            if ("0".Equals(sSucceed))
                            {
                                bFailed = false;
                                bSucceeded = true;
                            }
                            else
                            {
                                if (sDsc != string.Empty)
                                {
                                    sDsc = FormateToXml(sDsc);
                                    sDes = string.Format("{0}({1})", sDsc, sSucceed);
                                }
                                else
                                {
                                    sDes = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0001, sSucceed);
                                }
                            }
                        }
                        else
                            sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0019;
                    }
                    else
                        sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0019;
                }
                else
                {
                    sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0005;
                }
            }
            catch
            {
                sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0005;
            }

            #endregion
            return bSucceeded;
        }

        //成功错误判断
		//iTotalPageNum总页数
        private bool CheckSucceeded(string sData, ref int iTotalPageNum, ref string sReturnValue, ref bool bFailed, ref string sDes, ref int iCount)
        {
            // Judges one downloaded page. bFailed starts false, so a reply succeeds unless a
            // branch marks it failed. sReturnValue is only written on the data branch or on an
            // exception, so after a no-data reply the caller's previous value (null from
            // ReadDataEntry) is kept.
            bFailed = false;
            sDes = string.Empty;

            #region 检查U8返回结果的合法性
            XmlDocument oXmlData;
            oXmlData = new XmlDocument();

            try
            {
                oXmlData.LoadXml(sData);
                XmlElement oXmlDataRoot = oXmlData.DocumentElement;

                if (oXmlDataRoot.ChildNodes.Count > 0)
                {
                    // A root with exactly one child that has no children of its own is a no-data
                    // or status reply rather than a list of records.
                    if (oXmlDataRoot.ChildNodes.Count == 1 && oXmlDataRoot.FirstChild.ChildNodes.Count == 0)
                    {
                        //无数据返回
                        oXmlDataRoot = oXmlDataRoot.FirstChild as XmlElement;
                        if (oXmlDataRoot.Name.ToUpper() == "ROOT")
                        {
                            // A bare ROOT child only sets an informational message; the page still
                            // counts as successful.
                            sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0020;
                        }
                        else if (oXmlDataRoot.Name.ToUpper() == "ITEM")
                        {
                            string iKey = oXmlDataRoot.GetAttribute("key");
                            string iSucceed = oXmlDataRoot.GetAttribute("succeed");
                            string iDsc = oXmlDataRoot.GetAttribute("dsc");
                            // An ITEM child fails when succeed is not "0".
                            if (!"0".Equals(iSucceed))
                            {
                                bFailed = true;
                            }
                            if (iDsc != string.Empty)
                            {
                                iDsc = FormateToXml(iDsc);
                                sDes = string.Format("{0}({1})", iDsc, iSucceed);
                                // A non-empty dsc also marks failure, even when succeed is "0".
                                bFailed = true;
                            }
                        }
                    }
                    else
                    {
                        // Adds this page's record count to iCount instead of replacing it, so
                        // repeated calls with the same counter, as GetAllPageXml makes, give a
                        // running total: pages of 100 and 40 records leave 140.
                        iCount = iCount + oXmlDataRoot.ChildNodes.Count;
                        string strTotalPageNum = oXmlDataRoot.GetAttribute("totalpagenum");
                        if (!string.IsNullOrEmpty(strTotalPageNum))
                            iTotalPageNum = int.Parse(strTotalPageNum);

                        sReturnValue = oXmlDataRoot.GetAttribute("timestamp");
                        string lastQueryTime = "";
                        if (oXmlDataRoot.HasAttribute("lastquerydate"))
                            lastQueryTime = oXmlDataRoot.GetAttribute("lastquerydate");
                        // Example: timestamp "T" and lastquerydate "D" give "T;D", which
                        // GetEAIInterface splits on the next run; without lastquerydate the value
                        // is just "T".
                        if (lastQueryTime.Length > 0) sReturnValue = sReturnValue + ";" + lastQueryTime;
                    }
                }
                else
                {
                    sDes = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0020;
                }
            }
            catch (Exception e)
            {
                // Covers malformed XML and bad page numbers alike; the timestamp is cleared so a
                // failed read does not hand back a partial value.
                sDes = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0002, e.Message );
                bFailed = true;
                sReturnValue = "";
            }
            #endregion
            return (!bFailed);
        }
        #endregion
        #endregion

        #region IBackendSystem 成员

        public Hashtable Params
        {
            get
            {
                return _params;
            }
            set
            {
                _params = value;
            }
        }

        /// <summary>
        /// Client listing is not supported; the method always returns false with a null table.
        /// </summary>
        public bool GetClients(out Hashtable Clients, out AccessStatus Status)
        {
            Clients = null;
            Status = new AccessStatus();
            return false;
        }

        public string UICultureName
        {
            get
            {
                return uiCultureName;
            }
            set
            {
                // Setting the name also switches the current thread's UI culture, which affects
                // resource lookups that follow the current UI culture. An unknown name makes the
                // CultureInfo constructor throw.
                uiCultureName = value;
                System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(uiCultureName);
            }
        }

        /// <summary>
        /// Returns the URL built by the last ReadDataEntry or WriteDataEntry call, since both
        /// overwrite strServerName; the paging loop in ReadDataEntry posts to this property.
        /// </summary>
        public string ServerName
        {
            get
            {
                return strServerName;
            }
            set
            {
                strServerName = value;
            }
        }

        /// <summary>
        /// Credentials are not used: the getter returns null and the setter discards the value.
        /// </summary>
        public string Password
        {
            get
            {
                return null;
            }
            set
            {
            }
        }

        /// <summary>
        /// Not used: the getter returns null and the setter ignores its value.
        /// </summary>
        public string ParamsString
        {
            get
            {
                return null;
            }
            set
            {
            }
        }

        /// <summary>
        /// Always false, so the host is told no authentication step is needed.
        /// </summary>
        public bool IsAuthRequired
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Not used: the getter returns null and the setter ignores its value.
        /// </summary>
        public string UserName
        {
            get
            {
                return null;
            }
            set
            {
            }
        }

        public string ApplicationSystemName
        {
            get
            {
                return m_strAppSysName;
            }
        }

        /// <summary>
        /// Backed by m_backConnection, which OpenConnectionObject opens directly.
        /// </summary>
        public string BackConnection {
            get {
                return m_backConnection;
            }
            set {
                m_backConnection = value;
            }
        }

        /// <summary>
        /// Stored and returned only; nothing here reads it.
        /// </summary>
        public string CdxsConnection
        {
            get
            {
                return m_cdxsConnection;
            }
            set
            {
                m_cdxsConnection = value;
            }
        }

        /// <summary>
        /// 上传U8ERP
        /// </summary>
        private string PostToServer(string serviceUrl, string inXml,out string strError)
        {
            // Synchronous POST through MSXML ServerXMLHTTP. Any exception, including a timeout, is
            // reported only through strError with an empty return. The HTTP status code is not
            // inspected, so whatever body arrives is returned as the reply.
            string retStr = string.Empty;
            strError = string.Empty;
            ServerXMLHTTP http = new ServerXMLHTTPClass();
            try
            {
                // Arguments are resolve, connect, send and receive timeouts in milliseconds: 10 s,
                // 10 s, 60 s and 1,800,000 ms, which is 30 minutes to wait for a reply.
                http.setTimeouts(1000*10, 1000*10, 60000, 1800000);
                // The false async flag makes send block until the full response has arrived, so
                // responseText is ready on the next line.
                http.open("POST", serviceUrl, false, null, null);
                http.setRequestHeader("Content-Type", "text/xml");
                http.send(inXml);
                retStr = http.responseText;
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
            finally
            {
                http = null;
            }
            return retStr;
        }

        /// <summary>
        /// 上传U8ERP
        /// </summary>
        private string PostToServerNew(string serviceUrl, string inXml, out string strError)
        {
            // Alternative POST over HttpWebRequest with a UTF-8 body. Non-success HTTP statuses
            // raise WebException from GetResponse and end up in strError; an empty body also sets
            // strError.
            string retStr = string.Empty;
            strError = string.Empty;
            Stream responseStream = null;
            try
            {
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(serviceUrl);
                webRequest.Method = "POST";
                webRequest.ContentType = "text/xml";
                // 1000 * 60 * 30 = 1,800,000 ms, the same 30 minutes as the receive timeout in
                // PostToServer.
                webRequest.Timeout = 1000 * 60 * 30;
                System.Net.ServicePoint workPoint = webRequest.ServicePoint;
                // The limit applies to the ServicePoint shared by all requests to the same host,
                // not only to this request.
                workPoint.ConnectionLimit = 100;
                Stream myRequestStream = webRequest.GetRequestStream();
                byte[] byteArray1 = System.Text.Encoding.UTF8.GetBytes(inXml);
                myRequestStream.Write(byteArray1, 0, byteArray1.Length);
                myRequestStream.Close();
                WebResponse webResponse = webRequest.GetResponse();
                responseStream = webResponse.GetResponseStream();
                StreamReader responseStreamReader = new StreamReader(responseStream);

                retStr = responseStreamReader.ReadToEnd();
                if (string.IsNullOrEmpty(retStr))
                {
                    strError = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0003;
                }
                // The finally block closes the stream again; closing an already closed stream has
                // no effect.
                responseStream.Close();
                responseStreamReader.Close();
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
            finally
            {
                if (responseStream != null) responseStream.Close();
            }
            return retStr;
        }
        /// <summary>
        /// 处理下传U8非入账的数据。至U8供供商端时，调用本方法使相应数据标记为可以入账。
        /// </summary>
        private bool DoModifyFlag(string outXmlData,ref string strFlagXml,string strDataItemName,ref string strError)
        {
            // Collects the header/id text of each top-level element marked unmodify="y" in the raw
            // EAI data. It appends one voucher element per ID to the flag template, stores the
            // resulting XML back in strFlagXml and posts it. Returns true only when at least one
            // ID was found. The post's outcome shows only through strError; its reply is not
            // parsed.
            bool bModifyFlag = false;
            XmlDocument docXmlData = new XmlDocument();
            docXmlData.LoadXml(outXmlData);
            XmlElement eleXmlData = docXmlData.DocumentElement;
            List<string> strIDs = new List<string>();
            foreach (XmlNode eleNode in eleXmlData.ChildNodes)
            {
                XmlElement ele = eleNode as XmlElement;
                if (ele.HasAttribute("unmodify") && ele.GetAttribute("unmodify") == "y")
                {
                    // The voucher ID comes from the header/id child of each marked element.
                    XmlNode idNode = eleNode.SelectSingleNode("header/id");
                    strIDs.Add(idNode.InnerText);
                }
            }
            if (strIDs.Count > 0)
            {
                //修改待入账标志
                XmlDocument docFlag = new XmlDocument();
                docFlag.LoadXml(strFlagXml);
                // For the standard flag template, FirstChild is the stmodifyqueryflag element,
                // which receives the voucher entries. Example: IDs 101 and 102 for stsaleoutvouch
                // add two voucher elements with cvouchtype "stsaleoutvouch" and id "101" and
                // "102".
                XmlNode nodeFlag = docFlag.DocumentElement.FirstChild;
                foreach (string strID in strIDs)
                {
                    XmlElement ele = docFlag.CreateElement("voucher");
                    XmlAttribute attrib = docFlag.CreateAttribute("cvouchtype");
                    attrib.Value = strDataItemName;
                    ele.Attributes.Append(attrib);
                    attrib = docFlag.CreateAttribute("id");
                    attrib.Value = strID;
                    ele.Attributes.Append(attrib);
                    nodeFlag.AppendChild(ele);
                }
                strFlagXml = docFlag.OuterXml;
                PostToServer(strServerName, strFlagXml, out strError);
                bModifyFlag = true;
            }
            return bModifyFlag;
        }

        private void DoWithOutXml(ref string outXmlData,ref string strError)
        {
            // Normalizes a reply in place. An empty reply sets the no-data error. When the root
            // has returnCompress="y", the root's text is taken as base64 gzip and outXmlData is
            // replaced by the decompressed XML; otherwise the reply stays as it is.
            if (string.IsNullOrEmpty(outXmlData))
            {
                strError = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0004;
            }
            else
            {
                XmlDocument docXmlData = new XmlDocument();
                try
                {
                    docXmlData.LoadXml(outXmlData);
                    string strReturnCompress = "n";
                    if (docXmlData.DocumentElement.HasAttribute("returnCompress"))
                        strReturnCompress = docXmlData.DocumentElement.GetAttribute("returnCompress");
                    if (strReturnCompress == "y")
                    {
                        GZipUtility gzip = new GZipUtility();
                        outXmlData = gzip.DeCompressFromBase64String(docXmlData.DocumentElement.InnerText);
                    }  
                }
                catch
                {
                    // A parse or decompression failure sets strError but leaves outXmlData as
                    // received. strError is never cleared here, so callers have to start with it
                    // empty.
                    strError = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0005;
                }
            }
        }

        private void GetAllPageXml(ref string outXmlData,string sInXml,int iTotalPageNum,ref string strError,ref string outParams,ref AccessStatus Status)
        {
            // Fetches pages 2 to iTotalPageNum by resending the request with a needpage attribute,
            // and appends every top-level node of each successful page to the first page's
            // document. The merged XML is returned in outXmlData. A transport error returns at
            // once, leaving outXmlData as the failed reply. Example: a total of 3 sends needpage
            // "2" and then "3".
            XmlDocument docXmlData = new XmlDocument();
            docXmlData.LoadXml(outXmlData);
            XmlElement eleXmlData = docXmlData.DocumentElement;

            XmlDocument inDoc = new XmlDocument();
            inDoc.LoadXml(sInXml);
            XmlElement eleInDoc = inDoc.DocumentElement;
            // iTotalPageNum is passed by ref to CheckSucceeded below, so a page reporting a
            // different totalpagenum changes this loop's bound.
            for (int i = 2; i <= iTotalPageNum; i++)
            {
                AddAttribute(ref eleInDoc, "needpage", i.ToString());
                // strServerName must already hold the full URL, and strError is overwritten by
                // each post.
                outXmlData = PostToServer(strServerName, inDoc.OuterXml, out strError);
                if (!string.IsNullOrEmpty(strError))
                {
                    Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0006, strError);
                    if (myLog != null)
                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error, "请求数据时发生错误", strError);
                    return ;
                }
                DoWithOutXml(ref outXmlData, ref strError);
                if (myLog != null)
                    myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Info,
                        string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0007, i), outXmlData);
                bool bSucceeded = CheckSucceeded(outXmlData, ref iTotalPageNum,
                    ref outParams, ref Status.failed, ref Status.description, ref Status.lineInfo);
                if (bSucceeded)
                {
                    XmlDocument retOutDoc = new XmlDocument();
                    retOutDoc.LoadXml(outXmlData);
                    foreach (XmlNode item in retOutDoc.DocumentElement.ChildNodes)
                    {
                        // ImportNode with deep=true copies the node into the first page's
                        // document; appending a node owned by another XmlDocument would throw.
                        XmlNode psNode = (XmlNode)docXmlData.ImportNode(item, true);
                        eleXmlData.AppendChild(psNode);
                    }
                }
            }
            outXmlData = docXmlData.OuterXml;
            if (myLog != null)
                myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Info,
                    "合并后的原始数据", outXmlData);
        }
        /// <summary>
        /// 读U8
        /// </summary>
        /// <param name="outXmlData">EAI格式数据</param>
        /// <param name="outParams">最后取数时间戳</param>
        public bool ReadDataEntry(string DataID, string inParams, string LastReturnValue, out string outXmlData
                                , out string outParams, out AccessStatus Status)
        {
            // Read path. Status starts as failed, and each absent required parameter (ServerName,
            // AccountID, EAICode, XslPath, InboundXsl) returns false with a resource message. It
            // then either reloads a saved data file (TransferFailed) or queries the server. A
            // single-page result ends with outXmlData holding transformed XML. A multi-page result
            // is written to files, and outXmlData becomes the data file path.
            outXmlData = null;
            Status = new AccessStatus();
            Status.failed = true;
            Status.id = "ReadDataEntry";
            outParams = null;
            
            bool bReturn = false;
            
            //预处理变量定义
            string strErrDsc = string.Empty;
            string strDataItemId = string.Empty;
            string strDataItemCode = string.Empty;
            string strDataUserId = string.Empty;
            string strDataFilePath = string.Empty;
            string strLogEnabled = string.Empty;
            // This token serves the download-flag write-back below; GetEAIInterface makes its own
            // token for the query.
            string accessToken = RMToken();
            // An empty or null table fails before any other parameter is read.
            if (null == _params || _params.Count <= 0)
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0021;
                return bReturn;
            }
            if (_params.ContainsKey("DataItemCode"))
                strDataItemCode = _params["DataItemCode"].ToString();
            if (_params.ContainsKey("DataItemId"))
                strDataItemId = _params["DataItemId"].ToString();
            if (_params.ContainsKey("DataUserId"))
                strDataUserId = _params["DataUserId"].ToString();
            if (_params.ContainsKey("LogEnabled"))
            {
                strLogEnabled = _params["LogEnabled"].ToString();
                if (strLogEnabled == "true")
                    myLog = new DataItemLog(strDataItemId);
            }

            string strComanyName = null;
            string strEAICode = null;
            string strXslPath = null;
            string strInboundXsl = null;
            string strPageSize = string.Empty ;
            string strU8XmlFile = null;
            string strERPVoucher = string.Empty;
            int iTotalPageNum = 0;
            bool bIsSnapShot = false;

            if (!_params.ContainsKey("ServerName"))
            {
                
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0022;
                return bReturn;
            }
            strServerName = _params["ServerName"].ToString();
            if(strServerName.ToLower().StartsWith("http://"))
                strServerName = string.Format("{0}/U8eai/import.asp", strServerName);
            else
                strServerName = string.Format("http://{0}/U8eai/import.asp", strServerName);

            if (!_params.ContainsKey("AccountID")) //一个账套
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0023;
                return bReturn;
            }
            else
            {
                strComanyName = _params["AccountID"].ToString();
            }

            if (!_params.ContainsKey("EAICode")) //单据名
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0024;
                return bReturn;
            }
            else
            {
                strEAICode = _params["EAICode"].ToString();             
            }

            if (!_params.ContainsKey("XslPath"))
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0025;
                return bReturn;
            }
            else
            {
                strXslPath = _params["XslPath"].ToString();
            }
            if (!_params.ContainsKey("InboundXsl"))
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0026;
                return bReturn;
            }
            else
            {          
                strInboundXsl = _params["InboundXsl"].ToString();
            }

            if (_params.ContainsKey("DataFilePath"))
            {
                strDataFilePath = _params["DataFilePath"].ToString();
                // Cuts the last four characters, i.e. the extension of a name like "item.xml", to
                // name the folder that holds the page files.
                strU8XmlFile = strDataFilePath.Substring(0, strDataFilePath.Length - 4);
            }

            if (_params.ContainsKey("ERPVoucher")) strERPVoucher = _params["ERPVoucher"].ToString();

            bool bLoadDataFile = false;
            if (_params.Contains("TransferFailed"))
            {
                string strTemp = _params["TransferFailed"].ToString().Trim().ToLower();
                if (strTemp.Length > 0)
                {
                    // The trimmed, lower-cased value is looked up as a substring of the list, so
                    // "是", "true" and "1" turn the option on.
                    if (("是,true,1").IndexOf(strTemp) >= 0) bLoadDataFile = true;
                }
            }
            if (_params.ContainsKey("PageSize"))
            {
                strPageSize = _params["PageSize"].ToString();
                // The page folder is created or emptied only when PageSize is configured, before
                // any request is sent.
                MakeDirectoryForPage(strU8XmlFile);
            }
            if (_params.Contains("IsSnapShot"))
            {
                string strTemp = _params["IsSnapShot"].ToString().Trim().ToLower();
                if (strTemp.Length > 0)
                    if (("是,true,1").IndexOf(strTemp) >= 0) bIsSnapShot = true;
            }

            // On a failed-upload replay, the file at DataFilePath is loaded through LoadXmlFile's
            // encoding fallback, and Status.lineInfo is set to its top-level node count. Because
            // iTotalPageNum stays 0, it then goes through the same write-back and transform steps
            // as a single-page download.
            if (bLoadDataFile) //不从U8读取数据，从读取上传失败的数据文件中获取数据
            {
                XmlDocument xmlDoc = LoadXmlFile(strDataFilePath);
                outXmlData = xmlDoc.OuterXml;
                Status.lineInfo = xmlDoc.DocumentElement.ChildNodes.Count;
                bReturn = true;
            }
            else
            {
                // Customer queries need BackSystemVersion. Exactly "8.900" adds no extra columns.
                // Otherwise the part before the first dot must parse and be at least 10: "10.1"
                // gives 10 and adds the extra columns, while "9.5" gives 9 and is rejected.
                // Non-numeric values and an absent key also return false with a message.
                if (strDataItemCode == "customer")
                {
                    if(_params.Contains("BackSystemVersion"))
                    { 
                        try
                        {
                            if (_params["BackSystemVersion"].ToString() == "8.900")
                            {
                            strDynamicConditionForCustomers= string.Empty;
                            }
                            else
                            { 
                                string strVersion = _params["BackSystemVersion"].ToString();
                                strVersion = strVersion.Split('.')[0];
                                double backU8Version = 0;

                                if (double.TryParse(strVersion, out backU8Version))
                                {
                                    if (backU8Version >= 10)
                                    {
                                        // The leading comma lets the list follow bshop directly
                                        // inside the cfields attribute of the customer template.
                                        strDynamicConditionForCustomers = ",cCusHand,bOnGPinStore,bCredit,iCusCreLine,cMemo,cCusDepart,cCusPerson";
                                    }
                                     else
                                    {
                                        Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0027;
                                        return bReturn;
                                    }
                                }
                                else
                                {
                                    Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0028;
                                    return bReturn;
                                }
                            
                            
                            }
                        }
                        catch
                        {
                            Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0028;
                            return bReturn;
                        }                      

                    }
                    else
                    {
                        Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0029;
                        return bReturn;
                    }
                }
              
                string sInXml = null;
                // The stored returnvalue parameter supplies the incremental timestamp; an empty
                // string leads to a full download.
                sInXml = GetEAIInterface(strDataItemCode, strEAICode, _params["returnvalue"].ToString(), "Query", strComanyName);
                if (string.IsNullOrEmpty(sInXml)) throw new Exception( UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0030);
  
                // Example: PageSize "500" turns the marker into maxdataitems='500'; with no
                // PageSize the marker is removed. Templates without the marker are unchanged.
                if (string.IsNullOrEmpty(strPageSize)) sInXml = sInXml.Replace("[maxdataitems]", "");
                else sInXml = sInXml.Replace("[maxdataitems]", string.Format("maxdataitems='{0}'", strPageSize));

                if (myLog != null)
                    myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Send, "请求数据发出的请求指令", sInXml);
                try
                {
                    #region 请求
                    //1.从U8EAI服务器获取数据
                    outXmlData = PostToServer(strServerName, sInXml, out strErrDsc);

                    // A transport error returns at once with the raw reply logged; nothing is
                    // decompressed or written.
                    if (!string.IsNullOrEmpty(strErrDsc))
                    {
                        Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0006, strErrDsc);
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error, string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0008, strErrDsc),outXmlData);
                        return bReturn;
                    }
                    #endregion
                    //2.判断是否请求成功，并获取下一次数据请求时间戳
                    DoWithOutXml(ref outXmlData, ref strErrDsc);
                    
                    // The decompressed reply is dumped for inspection before it is checked, but
                    // only when the dump folder exists.
                    WriteTempOutFile(outXmlData, strDataItemCode, strEAICode);
                    if (string.IsNullOrEmpty(strErrDsc))
                    {
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Info,
                                "请求数据得到的原始格式数据", outXmlData);
                        // outParams receives the timestamp text built by CheckSucceeded, in the
                        // form GetEAIInterface splits on the next read.
                        bReturn = CheckSucceeded(outXmlData, ref iTotalPageNum,
                            ref outParams, ref Status.failed, ref Status.description, ref Status.lineInfo);
                        // Multi-page result: page 1 goes through the inbound XSLT straight into
                        // the data file with currentPage 1. Pages 2 to n are requested with
                        // needpage and written as Page{n}.xml in the page folder. Later pages are
                        // only decompressed and transformed, not checked with CheckSucceeded, and
                        // the loop stops at the first page error.
                        if (bReturn && iTotalPageNum > 1)
                        {
                            TansformDataToFile(outXmlData, strXslPath, strInboundXsl, strDataFilePath, 1);
                            XmlDocument inDoc = new XmlDocument();
                            inDoc.LoadXml(sInXml);
                            XmlElement eleInDoc = inDoc.DocumentElement;
                            for (int i = 2; i <= iTotalPageNum; i++)
                            {
                                if (!string.IsNullOrEmpty(strErrDsc))
                                    break;
                                AddAttribute(ref eleInDoc, "needpage", i.ToString());
                                string strPageFilePath = string.Format("{0}\\Page{1}.xml"
                                    , strU8XmlFile, i);
                                 // ServerName returns strServerName, so this is the same URL as
                                 // the first request.
                                 outXmlData = PostToServer(ServerName, inDoc.OuterXml, out strErrDsc);
                                DoWithOutXml(ref outXmlData, ref strErrDsc);
                                if (myLog != null)
                                {
                                    if (string.IsNullOrEmpty(strErrDsc))
                                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Info,
                                            string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0007, i), outXmlData);
                                    else
                                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error,
                                            string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0009, i, strErrDsc), strErrDsc);
                                }
                                if (string.IsNullOrEmpty(strErrDsc))
                                    TansformDataToFile(outXmlData, strXslPath, strInboundXsl, strPageFilePath, i);
                            }
                            if (string.IsNullOrEmpty(strErrDsc))
                            {
                                // On success the last page's reply overwrites the dump file.
                                // outXmlData becomes the data file path rather than XML; the block
                                // below skips the transform because iTotalPageNum is 2 or more.
                                WriteTempOutFile(outXmlData, strDataItemCode, strEAICode);
                                outXmlData = strDataFilePath;
                                Status.failed = false;
                                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0031;
                                bReturn = true;
                            }
                            else
                            {
                                Status.description = strErrDsc;
                            }
                        }
                          
                        
                    }
                }
                catch (Exception e)
                {
                    // Any exception during the request or paging clears outXmlData and reports a
                    // failure.
                    outXmlData = null;
                    Status.failed = true;
                    Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0010, e.Message);
                    if (myLog != null)
                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error,
                                "请求数据失败", e.Message);
                }
            }
            if (bReturn)
            {
                // Write-back, transform and snapshot apply only to single-page results, including
                // reloaded files; multi-page results were already written to files.
                if (iTotalPageNum < 2)
                {
                    try
                    {
                        //回写U8供应链下载标记
                        if (strERPVoucher.ToLower() == "true")
                        {
                            if (strDataItemCode != "ECvouch")
                            {
                                // The flag template gets EAICode as sender, the current time and
                                // the token; DoModifyFlag then fills in the voucher IDs.
                                string strFlagXml =
                                string.Format(C_EAI_INTERFACE_MODIFYQUERYFLAG, strEAICode
                                               , System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), accessToken);
                                // The raw EAI data is used here, before the transform, because the
                                // IDs are read from header/id in that format.
                                bool bModifyFlag = DoModifyFlag(outXmlData, ref strFlagXml, strDataItemCode, ref strErrDsc);
                                if (myLog != null && bModifyFlag)
                                {
                                    if (string.IsNullOrEmpty(strErrDsc))
                                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.CommandCompleted, "回写U8供应链下载标记成功", strFlagXml);
                                    else
                                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error, "回写U8供应链下载标记失败：" + strErrDsc, strFlagXml);
                                }
                                // Write-back errors are only logged and then cleared, so they
                                // never affect the result of the read.
                                strErrDsc = string.Empty;
                            }
                            else
                            {
                                // ECvouch orders use U8ECOrderAPI with their own update template
                                // and the same server URL, token and sender.
                                U8ECOrderAPI uf = new U8ECOrderAPI();
                                uf.ServerName = strServerName;
                                string strFlagXml =
                                string.Format(@"<?xml version='1.0' encoding='utf-8'?> 
                                <ufinterface roottag='eb_o2o_update' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='Add' dynamicdate='{1}'  from_account='lsfx'  accesss_token='{2}'> 
                                    
                                </ufinterface>", strEAICode
                                   , System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), accessToken);
                                bool bModifyFlag = uf.DoModifyFlag(outXmlData, ref strFlagXml, strDataItemCode, ref strErrDsc);
                                if (myLog != null && bModifyFlag)
                                {
                                    if (string.IsNullOrEmpty(strErrDsc))
                                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.CommandCompleted, "回写U8供应链下载标记成功", strFlagXml);
                                    else
                                        myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error, "回写U8供应链下载标记失败：" + strErrDsc, strFlagXml);
                                }
                                strErrDsc = string.Empty;
                            }
                        }
                        //3.从EAI接口格式转成零售格式
                        outXmlData = TansformData(outXmlData, strXslPath, strInboundXsl);
                        
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.DataConversionCompleted,
                                    "从原始数据转换到中间格式的数据", outXmlData);
                        Status.failed = false;
                        // Keeps an earlier message, such as the no-data text from CheckSucceeded,
                        // by wrapping it in a resource format.
                        if (Status.description != null && Status.description != string.Empty)
                            Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0011, Status.description);

                        XmlDocument fileXMLdoc = new XmlDocument();
                        fileXMLdoc.LoadXml(outXmlData);
                        //快照
                        if (fileXMLdoc.DocumentElement.ChildNodes.Count > 0 && bIsSnapShot)
                        {
                            outXmlData = DataMonitor.SaveDataToBackServerForRead(
                                BackConnection, DataID, fileXMLdoc, strDataFilePath, ref strErrDsc);
                            if (string.IsNullOrEmpty(strErrDsc))
                            {
                                if (myLog != null)
                                    myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.CommandCompleted,
                                        "数据快照成功", fileXMLdoc.OuterXml);
                            }
                            else
                            {

                                if (myLog != null)
                                    myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error,
                                        "数据快照出错：" + strErrDsc,"");
                                Status.failed = true;
                                Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0012, strErrDsc);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // A failure during write-back, transform or snapshot saves outXmlData to
                        // DataFilePath, the file that the TransferFailed path reloads.
                        Status.failed = true;
                        Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0013, e.Message);
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error,
                                "转换数据失败：" + e.Message, e.InnerException != null ? e.InnerException.Message : e.Message);
                        XmlDocument docResult = new XmlDocument();
                        docResult.LoadXml(outXmlData);
                        docResult.Save(strDataFilePath);
                    }
                }                        
            }
            else
            {
                // The failure description from the checks above is wrapped in a resource format
                // and logged.
                Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0014, Status.description);
                if (myLog != null)
                    myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error,
                        "请求数据失败", Status.description);
            }
            return bReturn;
        }

        private void AddAttribute(ref XmlElement e, string strName, string strValue)
        {
            // Overwrites an existing attribute or creates it, so resending with page 3 replaces
            // page 2's needpage value instead of adding a second attribute.
            if (e.HasAttribute(strName))
            {
                e.Attributes[strName].Value = strValue;
            }
            else
            {
                XmlAttribute att = e.OwnerDocument.CreateAttribute(strName);
                att.Value = strValue;
                e.Attributes.Append(att);
            }
        }

        public bool GetDataEntrySupported(out Hashtable DataEntries, out AccessStatus Status)
        {
            // Listing data entries is not supported; the method always returns false with a null
            // table.
            DataEntries = null;
            Status = new AccessStatus();
            return false;
        }

        public bool WriteDataEntry(string DataID, string inParams, string inXmlData,  out string outParams,  out AccessStatus Status)
        {
            // Upload path. It validates ServerName, AccountID, EAICode, XslPath and StoreType,
            // then picks the outbound stylesheet by store type. An input whose root has no
            // children succeeds at once. Otherwise the input is stamped with token attributes,
            // optionally snapshotted, transformed into workitem packages and posted by DoWorkSet,
            // and SaveStatus then writes any changes to DataFilePath.
            bool bReturn = false;
            outParams = null;
            Status = new AccessStatus();
            Status.failed = true;

            string strErrDsc = string.Empty;
            string strDataItemId = string.Empty;
            string strDataUserId = string.Empty;
            string strDataFilePath = null;
            string strLogEnabled = string.Empty;
            if (null == _params || _params.Count <= 0)
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0021;
                return bReturn;
            }
            if (_params.ContainsKey("DataItemId"))
            {
                strDataItemId = _params["DataItemId"].ToString();
            }
            if (_params.ContainsKey("DataUserId"))
            {
                strDataUserId = _params["DataUserId"].ToString();
            }
           
            string strComanyName = null;
            string strEAICode = null;
            string strXslPath = null;
            string strOutboundXsl = null;
            string strStoreTypeName = null;
            // Store type codes: the default is ZY, "直营专柜" maps to ZG and "加盟店" to JM. Each selects
            // the parameter OutboundXsl_ZY, OutboundXsl_ZG or OutboundXsl_JM, which must exist.
            string strStoreType = "ZY";

            if (!_params.ContainsKey("ServerName"))
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0022;
                return bReturn;
            }
            strServerName = _params["ServerName"].ToString();
            if (strServerName.ToLower().StartsWith("http://"))
                strServerName = string.Format("{0}/U8eai/import.asp", strServerName);
            else
                strServerName = string.Format("http://{0}/U8eai/import.asp", strServerName);

            if (!_params.ContainsKey("AccountID"))
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0023;
                return bReturn;
            }
            else
            {
                strComanyName = _params["AccountID"].ToString();
            }

            if (!_params.ContainsKey("EAICode")) //单据名
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0024;
                return bReturn;
            }
            else
            {
                strEAICode = _params["EAICode"].ToString();
            }

            if (!_params.ContainsKey("XslPath"))
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0025;
                return bReturn;
            }
            else
            {
                strXslPath = _params["XslPath"].ToString();
            }
            if (!_params.ContainsKey("StoreType"))
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0032;
                return bReturn;
            }
            else
            {
                strStoreTypeName = _params["StoreType"].ToString();
                if (strStoreTypeName == "直营专柜") strStoreType = "ZG";
                if (strStoreTypeName == "加盟店") strStoreType = "JM";
                string strOutboundXslParam = string.Format("OutboundXsl_{0}", strStoreType);
                if (!_params.ContainsKey(strOutboundXslParam))
                {
                    Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0026;
                    return bReturn;
                }
                else
                {
                    strOutboundXsl = _params[strOutboundXslParam].ToString();
                }
            }
            if (_params.ContainsKey("DataFilePath"))
            {
                strDataFilePath = _params["DataFilePath"].ToString();  
            }
            bool bIsSnapShot = false;
            if (_params.Contains("IsSnapShot"))
            {
                string strTemp = _params["IsSnapShot"].ToString().Trim().ToLower();
                if (strTemp.Length > 0)
                    if (("是,true,1").IndexOf(strTemp) >= 0) bIsSnapShot = true;
            }
            if (_params.ContainsKey("LogEnabled"))
            {
                strLogEnabled = _params["LogEnabled"].ToString();
                if (strLogEnabled == "true")
                    myLog = new DataItemLog(strDataItemId);
            }

            bool bContinue = true;
            XmlDocument docXmlData = new XmlDocument();
            try
            {
                docXmlData.LoadXml(inXmlData);
                // An empty document counts as a successful upload with nothing sent.
                if (docXmlData.DocumentElement.ChildNodes.Count <= 0)
                {
                    bContinue = false;
                    bReturn = true;
                    Status.failed = false;
                }
                else
                {
                    string accessToken = RMToken();
                    // The account and token attributes are set on the root before the snapshot and
                    // the transform.
                    docXmlData.DocumentElement.SetAttribute("from_account", "lsfx");
                    docXmlData.DocumentElement.SetAttribute("accesss_token", accessToken);
                }
            }
            catch (Exception e)
            {
                // Invalid input XML stops processing before SaveStatus, so nothing is written to
                // the data file.
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0033 + e.Message;
                bContinue = false;
            }
            if (bContinue)
            {
                if (bIsSnapShot)//快照
                {
                    // The snapshot's return value replaces the input text. The changed flag is set
                    // so SaveStatus writes the document even if no work item changes.
                    inXmlData = DataMonitor.SaveDataToBackServer(BackConnection, DataID, docXmlData
                        , strDataFilePath, ref strErrDsc);
                    _bStatusChanged = true;
                }
                // Only the snapshot step can have set strErrDsc at this point.
                if (strErrDsc.Length > 0)
                {
                    Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0034 + strErrDsc;
                    bContinue = false;
                }
                else
                {
                    if (myLog != null)
                        myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.Received,
                            "上传时转换前的数据", inXmlData);
                    try
                    {
                        inXmlData = TansformData(inXmlData, strXslPath, strOutboundXsl);
                        
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.DataConversionCompleted,
                                "转换成ERP系统可接受的格式的数据", inXmlData);
                        // From here on docXmlData holds the transformed workset that DoWorkSet
                        // edits and SaveStatus writes. If the transform throws, it still holds the
                        // pre-transform document.
                        docXmlData.LoadXml(inXmlData);
                    }
                    catch (Exception e)
                    {
                        Status.description =UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0035 + e.Message;
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.Error,
                                Status.description, e.Message);
                        bContinue = false;
                    }
                }
                if (bContinue)
                {
                    try
                    {
                        // DoWorkSet receives the full EAI URL built above and reports its counts
                        // through Status.
                        bReturn = DoWorkSet(strServerName, null, docXmlData, ref Status, DataID);
                    }
                    catch (Exception e)
                    {
                        Status.description = e.Message;
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.Error,
                                "上传数据发生错误", e.Message);
                        bReturn = false;
                    }
                }
                // Runs after success and after transform or post failures alike, so work items
                // that were marked or removed are saved whenever anything changed.
                SaveStatus(strDataFilePath, docXmlData);
            }

            return bReturn;
        }

        #region WrtieDataEntry 辅助事件
        private bool DoWorkSet(string strServerName, string sInParams, XmlDocument oXmlData, ref AccessStatus Status, string DataTypeID)
        {
            // Posts each workitem child of the root on its own and records the outcome in the
            // document: succeeded items are removed, failed ones get a status and message, and
            // empty ones get dataerror. Items that already have a status are not posted again.
            // Returns true only when no item in this run failed.
            bool bReturn = false;

            //预处理变量定义
            string sDyDate = string.Empty;
            string strOutXmlData = string.Empty;
            string strErrDsc = string.Empty;
            int iTotalPageNum = 0;
            string strRetLastAccessDate = string.Empty;
            string strMainTable = string.Empty;
            string strErrDscTmp = string.Empty;

            #region 参数检验
            if (null == oXmlData)
            {
                Status.description = UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0036;
                return false;
            }
            int iLoop = 0;
            int iSucceeded = 0;
            int iCount = oXmlData.DocumentElement.ChildNodes.Count;
            string strMainId = string.Empty;
            int j = 0;
            while (j < iCount)
            {
                strErrDsc = string.Empty;
                // Removing a succeeded item shifts later siblings left, so the current child is at
                // j - iSucceeded. Example: items A, B, C; A succeeds and is removed, then j=1 and
                // iSucceeded=1 give index 0, which is now B.
                XmlElement oE = oXmlData.DocumentElement.ChildNodes[j - iSucceeded] as XmlElement;
                if (!C_WorkItem.Equals(oE.Name.ToLower()))
                {
                    // Children not named workitem are only left out of the total used in the
                    // summary.
                    iCount--;
                }
                else
                {
                    if (!oE.HasChildNodes)
                    {
                        ++iLoop;
                        SetWorkItemAttribute(ref oE, C_WorkItem_Status_DataError, "非法数据");
                        j++;
                        continue;
                    }
                    string wStatus = oE.GetAttribute(C_WorkItem_Status);
                    // An item that already carries a status is skipped. A leftover "processed"
                    // item is removed and counted as succeeded; earlier failed or dataerror items
                    // stay and do not count as failures.
                    if (wStatus != string.Empty)
                    {                    
                        if (C_WorkItem_Status_Succeeded.Equals(wStatus))
                        {
                            ++iSucceeded;
                            SetWorkItemAttribute(ref oE, C_WorkItem_Status, C_WorkItem_Status_Succeeded);
                        }
                        j++;
                        continue;
                    }

                    // The inner XML of the work item is posted unchanged as the EAI request body.
                    sInParams = oE.InnerXml;
                    strMainId = oE.GetAttribute("mainid");

                    if (myLog != null)
                        myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.SendInterface,
                            string.Format("开始提交上传的数据包[{0}/{1}]",j + 1,iCount), sInParams);
                    #region 提交
                    strOutXmlData = PostToServer(strServerName, sInParams, out strErrDsc);

                    // A transport error is kept as is. Otherwise the reply is judged by
                    // CheckSucceeded, which also writes Status.failed and Status.description.
                    if (string.IsNullOrEmpty(strErrDsc))
                       if(!CheckSucceeded(ref strOutXmlData, ref Status.failed, ref Status.description))
                          strErrDsc = Status.description;
                    #endregion
                    if (string.IsNullOrEmpty(strErrDsc))
                    {
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.ReturnedInterfaceSucceed,
                                string.Format("上传数据包[{0}/{1}][U8EAI]返回成功信息", j + 1,iCount), strOutXmlData);

                        ++iSucceeded;
                        SetWorkItemAttribute(ref oE, C_WorkItem_Status, C_WorkItem_Status_Succeeded);
                    }
                    else
                    {
                        if (myLog != null)
                            myLog.AddDataItemLog(LogDirection.RetailToERP, LogStatus.ReturnedInterfaceError,
                                string.Format("上传数据包[{0}/{1}][U8EAI]返回错误：{2}",j + 1,iCount, strErrDsc), strOutXmlData);

                        ++iLoop;
                        // Only the last error text is kept, and it is the one shown in the failure
                        // summary.
                        strErrDscTmp = strErrDsc;
                        SetWorkItemAttribute(ref oE, C_WorkItem_Status,
                            C_WorkItem_Status_Failed);
                        // SetWorkItemAttribute strips "<" and "/>" from the message before storing
                        // it.
                        SetWorkItemAttribute(ref oE, C_WorkItem_Message, strErrDsc);
                    }
                    // For both success and failure, the retail record with this mainid is marked
                    // as exported through DataMonitor, using the MainTable, PrimaryKey and
                    // AccountID parameters. Any error text goes into strErrDsc, which is reset at
                    // the top of the next iteration.
                    if (!string.IsNullOrEmpty(strMainId) && _params.Contains("MainTable") && _params.Contains("PrimaryKey"))
                    {
                        string strVoucherID = DataMonitor.GetVouchAccountID(BackConnection,
                        _params["MainTable"].ToString(), _params["PrimaryKey"].ToString(), strMainId, _params["AccountID"].ToString());
                        DataMonitor.SetExport(BackConnection, strVoucherID, _params["DataItemId"].ToString()
                            , _params["MainTable"].ToString(), _params["PrimaryKey"].ToString(), strMainId, ref strErrDsc);
                    }
                    // A 10 ms pause separates consecutive posts.
                    Thread.Sleep(10);
                }
                j++;
            }

            // Example: 5 items with 3 succeeded and 2 failed give the failure summary with counts
            // 5, 3 and 2 plus the last error text.
            if (iLoop > 0)
            {
                Status.failed = true;
                Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0015, iCount, iSucceeded, iLoop, strErrDscTmp);
                bReturn = false;
            }
            else
            {
                Status.failed = false;
                Status.description = string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0016, iCount, iSucceeded);
                if (iTotalPageNum > 0)
				{
                    Status.description = Status.description + string.Format(UFIDA_Retail_BackendSystem_U87XSCM.RES_STR_INFO_0017, iTotalPageNum, strRetLastAccessDate);
				}
                bReturn = true;
            }
            #endregion
            return bReturn;
        }

        private void WriteTempOutFile(string sData, string strName, string strEAICode)
        {
            // Writes a debug dump only when the folder exists. The file name is built from the
            // data item code and the EAI code, and is overwritten on each call. Encoding.Default
            // is the system ANSI code page, and write errors are ignored.
            if (Directory.Exists(@"c:\U8EAIOUT"))
            {
                try
                {
                    string DataItemOut = string.Format(@"c:\U8EAIOUT\u8Out{0}({1}).xml", strName, strEAICode);
                    using (StreamWriter sw = new StreamWriter(DataItemOut, false, Encoding.Default))
                    {
                        sw.Write(sData);
                        sw.Close();
                    }
                }
                catch
                {
                }
            }
        }


        private void SetWorkItemAttribute(ref XmlElement oE, string attrName, string attrValue)
        {
            // A succeeded status removes the element from its parent instead of setting an
            // attribute; this keeps succeeded items out of the saved document and drives
            // DoWorkSet's index shift.
            if (null == oE) return;
            if (attrName == null || attrName.Length <= 0 || null == attrValue) return;
            if (attrName == C_WorkItem_Status && attrValue == C_WorkItem_Status_Succeeded)
            {
                oE.ParentNode.RemoveChild(oE);
            }
            else
            {
                // Example: "bad <x/> value" loses "<" to become "bad x/> value", then loses "/>"
                // to become "bad x value".
                attrValue = attrValue.Replace("<", ""); //重要
                attrValue = attrValue.Replace("/>", "");//尾为"/"则解析异常
                oE.SetAttribute(attrName, attrValue);
            }
            // Any change, including a removal, marks the document for SaveStatus.
            _bStatusChanged = true;
        }

		//读取成对出现的xml
          private XmlDocument LoadXmlFile(string fullFile)
          {
                // Loads the saved data file. If XmlDocument.Load fails, for example because the
                // bytes do not match the declared encoding, it rereads the file as system-default
                // text instead.
                XmlDocument xmldoc = new XmlDocument();
                try
                {
                    xmldoc.Load(fullFile);
                }
                catch
                {
                    StreamReader sr = new StreamReader(fullFile, Encoding.Default);
                    string contant = sr.ReadToEnd();
                    sr.Close();
                    if (contant.StartsWith("<?xml"))
                    {
                        // Removes as many leading characters as "<?xml version='1.0'?>" has (21),
                        // then adds a UTF-8 declaration. LoadXml parses from the string, so the
                        // declared encoding is not used to decode it.
                        contant = contant.Substring("<?xml version='1.0'?>".Length);
                    }
                    contant = "<?xml version='1.0' encoding='utf-8'?>" + contant;
                    xmldoc.LoadXml(contant);
                }
                return xmldoc;
            }


          
          #endregion
        #region 
        /// <summary>
        /// RSA公钥加密
        /// </summary>
        /// <param name="publickey">公钥字符串</param>
        /// <param name="content">明文</param>
        /// <returns>Base64编码的密文</returns>
        public static string RSAEncrypt(string publickey, string content)
        {
            // Uses PKCS#1 v1.5 padding (the false argument). The plaintext may be at most the
            // key's byte length minus 11 bytes, and the padding is random, so equal inputs give
            // different ciphertexts.
            System.Security.Cryptography.RSACryptoServiceProvider rsa = new System.Security.Cryptography.RSACryptoServiceProvider();
            rsa.FromXmlString(publickey);
            byte[] cipherbytes = rsa.Encrypt(System.Text.Encoding.UTF8.GetBytes(content), false);
            return Convert.ToBase64String(cipherbytes);
        }
        /// <summary>
        /// 私钥解密
        /// </summary>
        /// <param name="privatekey">私钥字符</param>
        /// <param name="content">密文</param>
        /// <returns>明文</returns>
        public static string RSADecrypt(string privatekey, string content)
        {
            // Needs XML key text that includes the private parameters, and base64 ciphertext
            // produced with the same PKCS#1 v1.5 padding as RSAEncrypt.
            System.Security.Cryptography.RSACryptoServiceProvider rsa = new System.Security.Cryptography.RSACryptoServiceProvider();
            rsa.FromXmlString(privatekey);
            byte[] cipherbytes = rsa.Decrypt(Convert.FromBase64String(content), false);
            return System.Text.Encoding.UTF8.GetString(cipherbytes);

        }
        private string RMToken()
        {
            string accessToken = "";
            try
            {
                // "hh" is the 12-hour hour, so a time of 15:05:09 contributes "030509", the same
                // text as 03:05:09 on that day.
                string Date = System.DateTime.Now.ToString("yyyyMMddhhmmss");
                // The plaintext is "open#lsfx#" + that timestamp + "#24", which is encrypted with
                // the embedded public key and returned as base64.
                string strJM = "open#lsfx#" + Date + "#24"; //加密内容

                accessToken = RSAEncrypt(publicKey, strJM);

            }
            catch (Exception ex)
            {
                // On failure the error is logged when logging is on, and an empty token is
                // returned, so the request still goes out with an empty accesss_token.
                if (myLog != null)
                    myLog.AddDataItemLog(LogDirection.ERPToRetail, LogStatus.Error, "生成加密出错：" + ex.Message, ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return accessToken;
        }
        #endregion
        #endregion

        #region 连接U87XSCM
        private void OpenConnectionObject(ref string strError)
        {
            // Each call creates a new SqlConnection from m_backConnection; open failures are
            // returned in strError instead of being thrown.
            try
            {
                objConn = new System.Data.SqlClient.SqlConnection(m_backConnection);

                if (objConn.State != ConnectionState.Open)
                {
                    objConn.Open();
                }
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
        }

        private void CloseConnectionObject(ref string strError)
        {
            // Any error while closing, including objConn being null, is returned in strError
            // instead of being thrown.
            try
            {
                if (objConn.State != ConnectionState.Closed) objConn.Close();
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
        }
        #endregion
    }
}
