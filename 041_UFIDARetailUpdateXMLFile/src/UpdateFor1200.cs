/*
 * Upgrades the retail receipt template XML files under the install path in place, once for the
 * simplified Chinese file and once for the traditional Chinese file. UpdateForXML1200 is the entry
 * point and hands each file name and language code to UpDateForRetailXML. That method loads the
 * file into an XmlDocument and runs a fixed sequence of rename, reorder and insert steps against
 * XPath locations. It saves the file only when a step has raised its change flag. Most insert
 * steps first look for the node they would add, so a rerun does not duplicate it, and some later
 * steps clone or anchor on nodes that earlier steps create, so the order of the steps matters.
 * UpDateShortCut is a separate helper that appends Name, Type and image attributes to a given
 * node.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// 
    /// 零售单模板 XML 升级：单据_零售单模板.xml 单据_零售单模板_zh-TW.xml
    /// 升级时使用对应的语言
    /// 1.将VIP统一改成会员（中文 会员 /繁体 會員）
    /// 2.Root/开单实体区  节点更改
    /// 3.Root/单据功能描述区/功能键[@Text='VIP']  节点更改
    /// 4.Root/VipConsumer  节点更改
    /// 5.Root/录入区/商品填充事件/列[@网格列='fchraddcode'] 节点添加
    /// 6.Root/单据功能描述区/功能键[@Name='PickUpSelf'] 节点添加
    /// 7.Root/单据功能描述区/功能键[@Name='ChangeNo'] 节点添加   
    /// 
    /// </summary>
    public class UpdateFor1200
    {
        /// <summary>
        /// Runs the upgrade for both template files in turn. Each call catches its own exceptions,
        /// so a failure while upgrading the simplified file does not stop the traditional file from
        /// being attempted.
        /// </summary>
        public static void UpdateForXML1200(string installPath)
        {
			// This log write sits outside any try block, so an exception thrown by it reaches the
			// caller and neither file is upgraded.
			EventLog.WriteEntry("xmlUpDateXML", "UpdateForXML1200");

			//升级 简体中文 xml
			UpDateForRetailXML(installPath, "单据_零售单模板.xml", "zh-CN");

			//升级 繁体中文 xml
			UpDateForRetailXML(installPath, "单据_零售单模板_zh-TW.xml", "zh-TW");
        }

		/// <summary>
		/// 升级 ：销售单XML          ：  installpath\\Data\\XML\\Receipt\\单据_零售单模板.xml         单据_零售单模板_zh-TW.xml
		/// </summary>
		/// <param name="installPath"></param>
		/// <param name="xmlFileName">单据_零售单模板.xml     单据_零售单模板_zh-TW.xml </param>
		/// <param name="lanType">语言类型</param>
		public static void UpDateForRetailXML(string installPath, string xmlFileName, string lanType)
		{
			// These three locals are shared by many of the steps below. Each step assigns them
			// before reading them, so no step depends on a value left over from an earlier one.
			XmlAttribute  specAttribute;
			XmlNode parentNode;
			XmlNode nextNode;

			// Everything from the log entry to the save is inside this try. Any exception ends the
			// upgrade of this file, for example a missing parent node that leaves a null to call
			// on, or malformed XML at load. Changes live only in the in-memory document until
			// Save, so an exception raised before Save leaves the file on disk unchanged.
			try
			{
			EventLog.WriteEntry("UpDateXML1110", "xml升级：installpath=" + installPath);
			// Builds a Windows-style path. For example, installPath D:\App and the simplified file
			// name give D:\App\Data\XML\Receipt\单据_零售单模板.xml.
			string  retailFile=installPath+"\\Data\\XML\\Receipt\\"+xmlFileName;
			// When the template file does not exist, the method returns without any change and
			// without writing a further log entry.
			if(File.Exists(retailFile))
			{
				//定义文档
				XmlDocument objDoc = new XmlDocument();
				
				//加载文档
				objDoc.Load(retailFile);
				EventLog.WriteEntry("xmlUpDateXML", "objDoc文件读取成功！" + retailFile);

				// Each step that changes the document sets this flag. The file is written back
				// only when the flag ends up true.
				bool xmlUpdate = false;
				//---------------------------------------------------
				//开单实体区
				//---------------------------------------------------
				//002 助记码 位置调整 在商品编号之后
				XmlNode addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchraddcode']");
				// Only the first Member with this MappingName is found. When no such Member
				// exists, the whole alignment, caption, width and reorder step is skipped.
				if (addCodeNode != null)
				{
					//1、左对齐
					specAttribute = addCodeNode.Attributes["Align"];
					// Each attribute is changed only if the node already carries it. Missing
					// attributes are not created here, unlike the SetAttribute calls in later
					// steps, which add the attribute when it is absent.
					if (specAttribute != null)
						specAttribute.Value = "Left";

					specAttribute = addCodeNode.Attributes["IsConfig"];
					if (specAttribute != null) specAttribute.Value = "1";

					//2、标题
					specAttribute = addCodeNode.Attributes["Caption"];
					if (specAttribute != null)
					{
						// For any lanType other than zh-CN or zh-TW, the Caption keeps its old
						// value.
						if (lanType == "zh-CN")
						{
							specAttribute.Value = "助记码";
						}
						else if (lanType == "zh-TW")
						{
							specAttribute.Value = "助記碼";
						}
					}
				
					//3、宽度
					specAttribute = addCodeNode.Attributes["Width"];
					if (specAttribute != null)
						specAttribute.Value = "70";

					//4、重新排序
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrSpec']");
					// SingleItem must exist here, because addCodeNode was found beneath it.
					XmlNode sItem = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					// Detaches the node and reinserts it directly after the anchor. For example,
					// children [A, fchraddcode, B, fchrSpec, C] become [A, B, fchrSpec,
					// fchraddcode, C].
					sItem.RemoveChild(addCodeNode);
					sItem.InsertAfter(addCodeNode, parentNode);
					// This step marks the document changed whenever fchraddcode exists, even when
					// its attributes and position already match. A template that has this member
					// is therefore saved again on every run.
					xmlUpdate = true;
				}

				//005 开单实体 改名 VIP一级价->会员一级价
				//Root/开单实体区/SingleItem/Member[@Caption='VIP一级价']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP一级价']");
				// Each rename matches on the exact old caption. Once a caption has been changed,
				// the XPath finds nothing and a rerun leaves that node alone. Only the first
				// matching Member is renamed, and the cast to XmlElement holds because the XPath
				// selects Member elements.
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员一级价");
					xmlUpdate = true;
				}

				//006 开单实体 改名 VIP二级价->会员二级价
				//Root/开单实体区/SingleItem/Member[@Caption='VIP二级价']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP二级价']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员二级价");
					xmlUpdate = true;
				}

				//007 开单实体 改名 VIP三级价->会员三级价
				//Root/开单实体区/SingleItem/Member[@Caption='VIP三级价']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP三级价']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员三级价");
					xmlUpdate = true;
				}
				
				//008 开单实体 改名 VIP四级价->会员四级价
				//Root/开单实体区/SingleItem/Member[@Caption='VIP四级价']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP四级价']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员四级价");
					xmlUpdate = true;
				}
				
				//009 开单实体 改名 VIP五级价->会员五级价
				//Root/开单实体区/SingleItem/Member[@Caption='VIP五级价']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP五级价']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员五级价");
					xmlUpdate = true;
				}
				
				//010 开单实体 改名 VIP六级价-> 会员六级价
				//Root/开单实体区/SingleItem/Member[@Caption='VIP六级价']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP六级价']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员六级价");
					xmlUpdate = true;
				}
				
				//011 开单实体 改名 VIP卡号-> 会员卡号
				//Root/开单实体区/SingleItem/Member[@Caption='VIP卡号']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP卡号']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员卡号");
					xmlUpdate = true;
				}
	
				//012 开单实体 改名 VIP折扣等级-> 会员折扣等级
				//Root/开单实体区/SingleItem/Member[@Caption='VIP折扣等级']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP折扣等级']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员折扣等级");
					xmlUpdate = true;
				}
			
				//013 开单实体 改名 VIP折扣额-> 会员折扣额
				//Root/开单实体区/SingleItem/Member[@Caption='VIP折扣额']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP折扣额']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员折扣额");
					xmlUpdate = true;
				}
			

				//014 开单实体 改名 VIP折扣率-> 会员折扣率
				//Root/开单实体区/SingleItem/Member[@Caption='VIP折扣率']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='VIP折扣率']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员折扣率");
					xmlUpdate = true;
				}
			
				//015 开单实体 改名 是否适用VIP-> 是否适用会员
				//Root/开单实体区/SingleItem/Member[@Caption='是否适用VIP']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='是否适用VIP']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "是否适用会员");
					xmlUpdate = true;
				}
			
				//016 是否已经使用VIP-> 是否已经使用会员
				//Root/开单实体区/SingleItem/Member[@Caption='是否已经使用VIP']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@Caption='是否已经使用VIP']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "是否已经使用会员");
					xmlUpdate = true;
				}

				//---------------------------------------------------
				//单据功能描述区
				//---------------------------------------------------
				//017 单据功能描述区 功能键VIP 改 会员
				//Root/单据功能描述区/功能键[@Text='VIP']
				addCodeNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Text='VIP']");
				// The function-key renames work like the caption renames above, but they match and
				// set the Text attribute instead of Caption.
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Text", "会员");
					xmlUpdate = true;
				}

				//018 单据功能描述区 功能键VIP信息 修改为 会员信息
				//Root/单据功能描述区/功能键[@Text='VIP信息']
				addCodeNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Text='VIP信息']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Text", "会员信息");
					xmlUpdate = true;
				}

				//019 VIPConsumer 修改VIP名称为会员
				//Root/VipConsumer/BaseInfo/Member[@MappingName='fchrVIPCardClassName']
				addCodeNode = objDoc.SelectSingleNode("Root/VipConsumer/BaseInfo/Member[@MappingName='fchrVIPCardClassName']");
				// These VipConsumer nodes are found by MappingName or Name rather than by their
				// old caption. Their Caption is therefore rewritten on every run in which the node
				// exists, and each such run marks the document changed.
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员级别");
					xmlUpdate = true;
				}

				//020 VIPConsumer VIP名称->会员名称
				//Root/VipConsumer/BaseInfo/Member[@MappingName='fnarconsumername']
				addCodeNode = objDoc.SelectSingleNode("Root/VipConsumer/BaseInfo/Member[@MappingName='fnarconsumername']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员名称");
					xmlUpdate = true;
				}
			

				//021 VIPConsumer VIP卡号-> 会员卡号
				//Root/VipConsumer/ConsumerList/Column[@Name='fnarvipcardcode']
				addCodeNode = objDoc.SelectSingleNode("Root/VipConsumer/ConsumerList/Column[@Name='fnarvipcardcode']");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "会员卡号");
					xmlUpdate = true;
				}
			

				//022 录入区 商品填充时间添加 助记码
				//Root/录入区/商品填充事件/列[@网格列='fchraddcode']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchraddcode']");
				XmlNode sptcsjNode;
				// Adds the grid-column mapping only when it is absent, as the last child of
				// 商品填充事件. If 商品填充事件 itself is missing, parentNode is null and AppendChild throws,
				// which ends this file's upgrade through the catch below.
				if (addCodeNode == null)
				{
					// CreateNode with an empty namespace URI yields an element in no namespace,
					// which matches the unprefixed names used by the XPath lookups.
					sptcsjNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					((XmlElement)(sptcsjNode)).SetAttribute("网格列", "fchraddcode");
					((XmlElement)(sptcsjNode)).SetAttribute("节点名称", "助记码");					
					((XmlElement)(sptcsjNode)).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(sptcsjNode);
					xmlUpdate = true;
				}

				//023 单据功能描述区 在 OweCustomer 之后添加 自提、提货券
				//Root/单据功能描述区/功能键[@Name='OweCustomer']
				addCodeNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='OweCustomer']");
				// Both new function keys are placed relative to OweCustomer. When OweCustomer is
				// absent, neither PickUpSelf nor ChangeNo is added, even if they are missing.
				if (addCodeNode != null)
				{
					nextNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PickUpSelf']");
					if (nextNode == null)
					{
						// The node is created through the anchor's owner document, which is
						// objDoc, so it can be inserted into this tree.
						nextNode = addCodeNode.OwnerDocument.CreateNode(XmlNodeType.Element, "功能键", "");
						((XmlElement)(nextNode)).SetAttribute("Name", "PickUpSelf");
						((XmlElement)(nextNode)).SetAttribute("Ctrl", "");
						((XmlElement)(nextNode)).SetAttribute("Alt", "Alt");
						((XmlElement)(nextNode)).SetAttribute("KeyText", "Alt+X");
						((XmlElement)(nextNode)).SetAttribute("Key", "X");
						// Text is set only for zh-CN and zh-TW. Any other lanType leaves the new
						// key without a Text attribute.
						if (lanType.Equals("zh-CN"))
						{
							((XmlElement)(nextNode)).SetAttribute("Text", "自提");
						}
						if (lanType.Equals("zh-TW"))
						{
							((XmlElement)(nextNode)).SetAttribute("Text", "自提");
						}
						((XmlElement)(nextNode)).SetAttribute("Icon", "");
						((XmlElement)(nextNode)).SetAttribute("Conditions", "IsPickUpSelf");
						((XmlElement)(nextNode)).SetAttribute("IsDisplay", "True");
						((XmlElement)(nextNode)).SetAttribute("Order", "18");
						((XmlElement)(nextNode)).SetAttribute("Type", "2");
						((XmlElement)(nextNode)).SetAttribute("image", "");

						// Each new key gets one 执行功能 child whose 名称 equals the key's Name.
						XmlNode executeNode = addCodeNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");
						((XmlElement)(executeNode)).SetAttribute("名称", "PickUpSelf");
						((XmlElement)(executeNode)).SetAttribute("内部命令", "True");
						nextNode.AppendChild(executeNode);
						// Inserts PickUpSelf directly after OweCustomer, ahead of whichever
						// sibling followed OweCustomer before.
						addCodeNode.ParentNode.InsertAfter(nextNode, addCodeNode);
						xmlUpdate = true;
					}
					
					// ChangeNo is checked separately from PickUpSelf, so a file that already has
					// PickUpSelf but lacks ChangeNo still gets ChangeNo.
					nextNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='ChangeNo']");
					if (nextNode == null)
					{
						nextNode = addCodeNode.OwnerDocument.CreateNode(XmlNodeType.Element, "功能键", "");
						((XmlElement)(nextNode)).SetAttribute("Name", "ChangeNo");
						((XmlElement)(nextNode)).SetAttribute("Ctrl", "");
						((XmlElement)(nextNode)).SetAttribute("Alt", "Alt");
						((XmlElement)(nextNode)).SetAttribute("KeyText", "Alt+C");
						((XmlElement)(nextNode)).SetAttribute("Key", "C");
						if (lanType.Equals("zh-CN"))
						{
							((XmlElement)(nextNode)).SetAttribute("Text", "提货券");
						}
						if (lanType.Equals("zh-TW"))
						{
							((XmlElement)(nextNode)).SetAttribute("Text", "提貨券");
						}
						((XmlElement)(nextNode)).SetAttribute("Icon", "");
						((XmlElement)(nextNode)).SetAttribute("Conditions", "IsGiftToken");
						((XmlElement)(nextNode)).SetAttribute("IsDisplay", "True");
						((XmlElement)(nextNode)).SetAttribute("Order", "18");
						((XmlElement)(nextNode)).SetAttribute("Type", "");
						((XmlElement)(nextNode)).SetAttribute("image", "");
						
						XmlNode executeNode=addCodeNode.OwnerDocument.CreateNode(XmlNodeType.Element, "执行功能", "");							
						((XmlElement)(executeNode)).SetAttribute("名称", "ChangeNo");							
						((XmlElement)(executeNode)).SetAttribute("内部命令", "True");	
						nextNode.AppendChild(executeNode);

						// PickUpSelf is looked up again because nextNode now holds the ChangeNo
						// element. PickUpSelf exists at this point, either from the file or from
						// the insert above, so ChangeNo lands right after it. When both keys are
						// new, the order becomes OweCustomer, PickUpSelf, ChangeNo.
						addCodeNode = objDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='PickUpSelf']");
						addCodeNode.ParentNode.InsertAfter(nextNode,addCodeNode);
						xmlUpdate = true;
					}
				}

				//024 VipConsumer增加 点数有效期节点
				//Root/VipConsumer/ConsumerNote
				addCodeNode = objDoc.SelectSingleNode("Root/VipConsumer/ConsumerNote");
				// PointValidateDate is added only when ConsumerNote exists and PointValidateDate
				// does not. The new node goes to the end of VipConsumer, not next to ConsumerNote.
				if (addCodeNode != null)
				{
					nextNode = objDoc.SelectSingleNode("Root/VipConsumer/PointValidateDate");
					if (nextNode == null)
					{
						nextNode = addCodeNode.OwnerDocument.CreateNode(XmlNodeType.Element, "PointValidateDate", "");
						((XmlElement)(nextNode)).SetAttribute("IsDisplay", "0");
						// Assigning InnerXml parses the string into three Column child elements.
						// The markup must stay well formed, or an XmlException ends this file's
						// upgrade.
						nextNode.InnerXml= "\r\n<Column Name='fintValidPoint' Width='200' Format='V' Align='Center' Caption='积分' IsReadOnly='1' />\r\n<Column Name='fdtmValidDate' Width='200' Format='' Align='Center' Caption='有效期至' IsReadOnly='1' />\r\n<Column Name='fbitValid' Width='200' Format='' Align='Center' Caption='状态' IsReadOnly='1' />";
						parentNode = objDoc.SelectSingleNode("Root/VipConsumer");
						parentNode.AppendChild(nextNode);
						xmlUpdate = true;
					}  
				}

				//025 开单实体区增加 节点 fchrECOrderDetailID
				//Root/开单实体区/SingleItem/Member[@MappingName='fchrECOrderDetailID']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrECOrderDetailID']");
				// The hidden members added here and below share most attributes: not displayed,
				// not in the grid, not configurable, and Order 71. They differ in MappingName,
				// Caption and DataType, and each one is appended at the end of SingleItem.
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					//不显示  列
					((XmlElement)(addCodeNode)).SetAttribute("IsDisplay", "0");
					//不显示   编辑行上的列
					((XmlElement)(addCodeNode)).SetAttribute("IsInGrid", "0");
					((XmlElement)(addCodeNode)).SetAttribute("IsConfig", "0");
					((XmlElement)(addCodeNode)).SetAttribute("Order", "71");
					((XmlElement)(addCodeNode)).SetAttribute("DataType", "string");
					((XmlElement)(addCodeNode)).SetAttribute("Align", "Right");
					((XmlElement)(addCodeNode)).SetAttribute("Width", "100");
					((XmlElement)(addCodeNode)).SetAttribute("Format", "");
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "fchrECOrderDetailID");
					((XmlElement)(addCodeNode)).SetAttribute("Conditions", "");
					((XmlElement)(addCodeNode)).SetAttribute("MappingName", "fchrECOrderDetailID");
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//026 录入区  商品填充时间 添加列 fchrECOrderDetailID
				//Root/录入区/商品填充事件/列[@网格列='fchrECOrderDetailID']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrECOrderDetailID']");
				// Each hidden member has a matching 列 under 商品填充事件 whose 网格列 and 节点名称 equal its
				// MappingName. The member and its 列 are checked independently, so a file that has
				// only one of them gets just the other.
				if (addCodeNode == null)
				{
					sptcsjNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					((XmlElement)(sptcsjNode)).SetAttribute("网格列", "fchrECOrderDetailID");
					((XmlElement)(sptcsjNode)).SetAttribute("节点名称", "fchrECOrderDetailID");					
					((XmlElement)(sptcsjNode)).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(sptcsjNode);
					xmlUpdate = true;
				}

				//027 开单实体区增加 节点 fchrPID
				//Root/开单实体区/SingleItem/Member[@MappingName='fchrPID']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrPID']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					//不显示  列
					((XmlElement)(addCodeNode)).SetAttribute("IsDisplay", "0");
					//不显示   编辑行上的列
					((XmlElement)(addCodeNode)).SetAttribute("IsInGrid", "0");
					((XmlElement)(addCodeNode)).SetAttribute("IsConfig", "0");
					((XmlElement)(addCodeNode)).SetAttribute("Order", "71");
					((XmlElement)(addCodeNode)).SetAttribute("DataType", "string");
					((XmlElement)(addCodeNode)).SetAttribute("Align", "Right");
					((XmlElement)(addCodeNode)).SetAttribute("Width", "100");
					((XmlElement)(addCodeNode)).SetAttribute("Format", "");
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "fchrPID");
					((XmlElement)(addCodeNode)).SetAttribute("Conditions", "");
					((XmlElement)(addCodeNode)).SetAttribute("MappingName", "fchrPID");
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//028 录入区  商品填充时间 添加列 fchrPID
				//Root/录入区/商品填充事件/列[@网格列='fchrPID']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrPID']");
				if (addCodeNode == null)
				{
					sptcsjNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					((XmlElement)(sptcsjNode)).SetAttribute("网格列", "fchrPID");
					((XmlElement)(sptcsjNode)).SetAttribute("节点名称", "fchrPID");					
					((XmlElement)(sptcsjNode)).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(sptcsjNode);
					xmlUpdate = true;
				}

				//029 开单实体区增加 节点 fchrChangeNo
				//Root/开单实体区/SingleItem/Member[@MappingName='fchrChangeNo']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrChangeNo']");
				// fchrChangeNo must exist after this step, because the printer-name and ingredient
				// steps below clone it and use it as their anchor.
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					//不显示  列
					((XmlElement)(addCodeNode)).SetAttribute("IsDisplay", "0");
					//不显示   编辑行上的列
					((XmlElement)(addCodeNode)).SetAttribute("IsInGrid", "0");
					((XmlElement)(addCodeNode)).SetAttribute("IsConfig", "0");
					((XmlElement)(addCodeNode)).SetAttribute("Order", "71");
					((XmlElement)(addCodeNode)).SetAttribute("DataType", "string");
					((XmlElement)(addCodeNode)).SetAttribute("Align", "Right");
					((XmlElement)(addCodeNode)).SetAttribute("Width", "100");
					((XmlElement)(addCodeNode)).SetAttribute("Format", "");
					((XmlElement)(addCodeNode)).SetAttribute("Caption", "fchrChangeNo");
					((XmlElement)(addCodeNode)).SetAttribute("Conditions", "");
					((XmlElement)(addCodeNode)).SetAttribute("MappingName", "fchrChangeNo");
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//030 录入区  商品填充时间 添加列 fchrChangeNo
				//Root/录入区/商品填充事件/列[@网格列='fchrChangeNo']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrChangeNo']");
				if (addCodeNode == null)
				{
					sptcsjNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					((XmlElement)(sptcsjNode)).SetAttribute("网格列", "fchrChangeNo");
					((XmlElement)(sptcsjNode)).SetAttribute("节点名称", "fchrChangeNo");					
					((XmlElement)(sptcsjNode)).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(sptcsjNode);
					xmlUpdate = true;
				}

				//031 字体 控制 网格标题行  增加 字体样式
				//Root/字体控制/网格标题行字体
				addCodeNode = objDoc.SelectSingleNode("Root/字体控制/网格标题行字体");
				// The font steps set attributes on any of these nodes that exist, overwriting a
				// value already there, and they mark the document changed each time.
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("FontStyle", "Regular");
					xmlUpdate = true;
				}

				//032 字体 控制 网格偶数行 增加 字体大小
				//Root/字体控制/网格偶数行字体
				addCodeNode = objDoc.SelectSingleNode("Root/字体控制/网格偶数行字体");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("FontSize", "10.5");
					xmlUpdate = true;
				}

				//033 字体 控制 网格基数行 增加 字体大小
				//Root/字体控制/网格奇数行字体
				addCodeNode = objDoc.SelectSingleNode("Root/字体控制/网格奇数行字体");
				if (addCodeNode != null)
				{
					((XmlElement)(addCodeNode)).SetAttribute("FontSize", "10.5");
					xmlUpdate = true;
				}

				//034 开单实体区  增加两个Member 用于存储打印机名和模板名
				//Root/开单实体区/SingleItem/Member[@MappingName='fchrPrinterName']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrPrinterName']");
				// These two locals serve the clone-based steps below. refNode is the Member used
				// as template and anchor, and newNode is the copy being placed.
				XmlNode refNode;
				XmlNode newNode;
				// Only fchrPrinterName is tested here. When it is absent, the printer and template
				// members and their two 列 entries are all added, without a separate check for
				// fchrTemplateName.
				if (addCodeNode == null)
				{
					refNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrChangeNo']");
					// Clone makes a deep copy of fchrChangeNo with every attribute it carries in
					// this file. Only Order, Caption and MappingName are then overwritten, and the
					// copy joins the tree only when InsertAfter places it.
					newNode = refNode.Clone();
					((XmlElement)(newNode)).SetAttribute("Order", "71");
					((XmlElement)(newNode)).SetAttribute("Caption", "fchrPrinterName");
					((XmlElement)(newNode)).SetAttribute("MappingName", "fchrPrinterName");
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.InsertAfter(newNode, refNode);
										
					newNode = refNode.Clone();
					((XmlElement)(newNode)).SetAttribute("Order", "71");
					((XmlElement)(newNode)).SetAttribute("Caption", "fchrTemplateName");
					((XmlElement)(newNode)).SetAttribute("MappingName", "fchrTemplateName");
					// Both inserts use fchrChangeNo as the anchor, so the later insert sits closer
					// to it. The result is fchrChangeNo, fchrTemplateName, fchrPrinterName.
					parentNode.InsertAfter(newNode, refNode);

					sptcsjNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					((XmlElement)(sptcsjNode)).SetAttribute("网格列", "fchrPrinterName");
					((XmlElement)(sptcsjNode)).SetAttribute("节点名称", "fchrPrinterName");					
					((XmlElement)(sptcsjNode)).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(sptcsjNode);
					
					sptcsjNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					((XmlElement)(sptcsjNode)).SetAttribute("网格列", "fchrTemplateName");
					((XmlElement)(sptcsjNode)).SetAttribute("节点名称", "fchrTemplateName");					
					((XmlElement)(sptcsjNode)).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(sptcsjNode);
					
					xmlUpdate = true;
				}

				//365 ShowStockQuantity
				//Root/ShowStockQuantity
				addCodeNode = objDoc.SelectSingleNode("Root/ShowStockQuantity");
				// When these flag nodes are missing, they are appended as the last children of the
				// root element with Value false. An existing node keeps its value.
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "ShowStockQuantity", "");
					((XmlElement)(addCodeNode)).SetAttribute("Value", "false");
					objDoc.DocumentElement.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//366 LowProfile
				//Root/LowProfile
				addCodeNode = objDoc.SelectSingleNode("Root/LowProfile");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "LowProfile", "");
					((XmlElement)(addCodeNode)).SetAttribute("Value", "false");
					objDoc.DocumentElement.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//post052
				//开单实体区增加商品配料信息
				//Root/开单实体区/SingleItem/Member[@MappingName='fbitIngredient']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fbitIngredient']");
				// Uses the same clone-and-insert pattern as the printer step. When both steps run
				// in one pass, the members following fchrChangeNo read fbitIngredient,
				// fchrTemplateName, fchrPrinterName. The newNode variable is then reused to build
				// the matching 列 entry.
				if (addCodeNode == null)
				{
					refNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrChangeNo']");
					newNode = refNode.Clone();
					((XmlElement)(newNode)).SetAttribute("Order", "71");
					((XmlElement)(newNode)).SetAttribute("Caption", "fbitIngredient");
					((XmlElement)(newNode)).SetAttribute("MappingName", "fbitIngredient");
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.InsertAfter(newNode, refNode);

					newNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					(newNode as XmlElement).SetAttribute("网格列", "fbitIngredient");
					(newNode as XmlElement).SetAttribute("节点名称", "fbitIngredient");
					(newNode as XmlElement).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(newNode);

					xmlUpdate = true;
				}

				//开单实体区 增加 fbitElecGift
				//Root/开单实体区/SingleItem/Member[@MappingName='fbitElecGift']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fbitElecGift']");
				// From here on, the members are built directly rather than cloned. fbitElecGift
				// pairs DataType bool with 类型 b, and fintGroupCount below pairs double with d,
				// while the string members use s.
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					(addCodeNode as XmlElement).SetAttribute("IsDisplay", "0");
					(addCodeNode as XmlElement).SetAttribute("IsInGrid", "0");
					(addCodeNode as XmlElement).SetAttribute("IsConfig", "0");
					(addCodeNode as XmlElement).SetAttribute("Order", "71");
					(addCodeNode as XmlElement).SetAttribute("DataType", "bool");
					(addCodeNode as XmlElement).SetAttribute("Align", "Right");
					(addCodeNode as XmlElement).SetAttribute("Width", "100");					
					(addCodeNode as XmlElement).SetAttribute("Format", "");
					(addCodeNode as XmlElement).SetAttribute("Caption", "fbitElecGift");	
					(addCodeNode as XmlElement).SetAttribute("Conditions", "");
					(addCodeNode as XmlElement).SetAttribute("MappingName", "fbitElecGift");	
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//Root/录入区/商品填充事件/列[@网格列='fbitElecGift']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fbitElecGift']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					(addCodeNode as XmlElement).SetAttribute("网格列", "fbitElecGift");
					(addCodeNode as XmlElement).SetAttribute("节点名称", "fbitElecGift");
					(addCodeNode as XmlElement).SetAttribute("类型", "b");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(addCodeNode);

					xmlUpdate = true;
				}

				//开单实体区 增加 fchrPromotionCode
				//Root/开单实体区/SingleItem/Member[@MappingName='fchrPromotionCode']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrPromotionCode']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					(addCodeNode as XmlElement).SetAttribute("IsDisplay", "0");
					(addCodeNode as XmlElement).SetAttribute("IsInGrid", "0");
					(addCodeNode as XmlElement).SetAttribute("IsConfig", "0");
					(addCodeNode as XmlElement).SetAttribute("Order", "71");
					(addCodeNode as XmlElement).SetAttribute("DataType", "string");
					(addCodeNode as XmlElement).SetAttribute("Align", "Right");
					(addCodeNode as XmlElement).SetAttribute("Width", "100");					
					(addCodeNode as XmlElement).SetAttribute("Format", "");
					(addCodeNode as XmlElement).SetAttribute("Caption", "促销组合编码");	
					(addCodeNode as XmlElement).SetAttribute("Conditions", "");
					(addCodeNode as XmlElement).SetAttribute("MappingName", "fchrPromotionCode");	
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//Root/录入区/商品填充事件/列[@网格列='fchrPromotionCode']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrPromotionCode']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					(addCodeNode as XmlElement).SetAttribute("网格列", "fchrPromotionCode");
					(addCodeNode as XmlElement).SetAttribute("节点名称", "fchrPromotionCode");
					(addCodeNode as XmlElement).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//开单实体区 增加 fchrPromotionName
				//Root/开单实体区/SingleItem/Member[@MappingName='fchrPromotionName']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrPromotionName']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					(addCodeNode as XmlElement).SetAttribute("IsDisplay", "0");
					(addCodeNode as XmlElement).SetAttribute("IsInGrid", "0");
					(addCodeNode as XmlElement).SetAttribute("IsConfig", "0");
					(addCodeNode as XmlElement).SetAttribute("Order", "71");
					(addCodeNode as XmlElement).SetAttribute("DataType", "string");
					(addCodeNode as XmlElement).SetAttribute("Align", "Right");
					(addCodeNode as XmlElement).SetAttribute("Width", "100");					
					(addCodeNode as XmlElement).SetAttribute("Format", "");
					(addCodeNode as XmlElement).SetAttribute("Caption", "促销组合名称");	
					(addCodeNode as XmlElement).SetAttribute("Conditions", "");
					(addCodeNode as XmlElement).SetAttribute("MappingName", "fchrPromotionName");	
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//Root/录入区/商品填充事件/列[@网格列='fchrPromotionName']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fchrPromotionName']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					(addCodeNode as XmlElement).SetAttribute("网格列", "fchrPromotionName");
					(addCodeNode as XmlElement).SetAttribute("节点名称", "fchrPromotionName");
					(addCodeNode as XmlElement).SetAttribute("类型", "s");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//开单实体区 增加 fintGroupCount
				//Root/开单实体区/SingleItem/Member[@MappingName='fintGroupCount']
				addCodeNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fintGroupCount']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "Member", "");
					(addCodeNode as XmlElement).SetAttribute("IsDisplay", "0");
					(addCodeNode as XmlElement).SetAttribute("IsInGrid", "0");
					(addCodeNode as XmlElement).SetAttribute("IsConfig", "0");
					(addCodeNode as XmlElement).SetAttribute("Order", "71");
					(addCodeNode as XmlElement).SetAttribute("DataType", "double");
					(addCodeNode as XmlElement).SetAttribute("Align", "Right");
					(addCodeNode as XmlElement).SetAttribute("Width", "100");					
					(addCodeNode as XmlElement).SetAttribute("Format", "");
					(addCodeNode as XmlElement).SetAttribute("Caption", "促销组合组数");	
					(addCodeNode as XmlElement).SetAttribute("Conditions", "");
					(addCodeNode as XmlElement).SetAttribute("MappingName", "fintGroupCount");	
					parentNode = objDoc.SelectSingleNode("Root/开单实体区/SingleItem");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//Root/录入区/商品填充事件/列[@网格列='fintGroupCount']
				addCodeNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='fintGroupCount']");
				if (addCodeNode == null)
				{
					addCodeNode = objDoc.CreateNode(XmlNodeType.Element, "列", "");
					(addCodeNode as XmlElement).SetAttribute("网格列", "fintGroupCount");
					(addCodeNode as XmlElement).SetAttribute("节点名称", "fintGroupCount");
					(addCodeNode as XmlElement).SetAttribute("类型", "d");
					parentNode = objDoc.SelectSingleNode("Root/录入区/商品填充事件");
					parentNode.AppendChild(addCodeNode);
					xmlUpdate = true;
				}

				//添加 会员消费 Column
				//Root/VipConsumer/ConsumerList
				addCodeNode = objDoc.SelectSingleNode("Root/VipConsumer/ConsumerList");
				// Looks up ConsumerList and a reference column by caption, then passes them to
				// UpdateHelper.CreateVipConsumerList. The call also receives the new column's
				// name, width, alignment, caption and data type.
				refNode = objDoc.SelectSingleNode("Root/VipConsumer/ConsumerList/Column[@Caption='单据日期']");
				xmlUpdate = UpdateHelper.CreateVipConsumerList(addCodeNode, "fchrCode", "120", "", "Left", "", "1", 
					"1", "单据编号", "string", refNode);

				refNode = objDoc.SelectSingleNode("Root/VipConsumer/ConsumerList/Column[@Caption='实销金额']");
				xmlUpdate = UpdateHelper.CreateVipConsumerList(addCodeNode, "fchrPromotionTitle", "100", "", "Left", "", "1", 
					"1", "促销活动", "string", refNode);

				// Logs the final value of the flag just before it decides whether the file is
				// saved.
				EventLog.WriteEntry("xmlUpDateXML", "xml升级：isUpdate=" + xmlUpdate.ToString());

				if(xmlUpdate)
				{
					EventLog.WriteEntry("xmlUpDateXML", "xml升级：修改后的objDoc准备保存");
					// Save overwrites the template file in place, and this method writes no backup
					// copy first.
					objDoc.Save(retailFile);
				}

				objDoc = null;
			}
			}
			catch (Exception ex)
			{
				// Only the exception message is logged, and the exception is not rethrown. Callers
				// therefore cannot tell from this method whether the file was upgraded.
				EventLog.WriteEntry("xmlUpDateXML", "xml升级：异常：" + ex.Message);
			}
		}
		
		/// <summary>
		/// 为节点添加 Name、Type、image 属性
		/// </summary>
		public static void UpDateShortCut(XmlDocument objDoc, ref XmlNode objNode, string name, string Type, string image)
		{
			// Creates each attribute through objDoc and appends it. XmlAttributeCollection.Append
			// replaces an existing attribute of the same name, so repeated calls leave a single
			// Name, Type and image holding the latest values. objNode must be an element, because
			// Attributes is null for other node kinds.
			XmlAttribute objAttr = objDoc.CreateAttribute("Name");
			objAttr.Value = name;
			objNode.Attributes.Append(objAttr);

			objAttr = objDoc.CreateAttribute("Type");
			objAttr.Value = Type;
			objNode.Attributes.Append(objAttr);

			objAttr = objDoc.CreateAttribute("image");
			objAttr.Value = image;
			objNode.Attributes.Append(objAttr);
		}
    }
}
