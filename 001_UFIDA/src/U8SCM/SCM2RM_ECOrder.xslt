<?xml version="1.0" encoding="utf-8"?>
<!-- The back system's answer to an online-order query (eb_trade_o2o: the orders, eb_refund_o2o: the buyers'
     refunds of taken orders, each with its lines: the refund's code in fchrCoECOrderCode) as the store's data set of orders: RetailVouch (one row an order, its
     state in sysstatus) and RetailVouchDetail (its lines, the item as the head office's item ID). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:ext="urn:selsaro_retail_2_u8scm" exclude-result-prefixes="ext">
  <xsl:output method="xml" encoding="utf-8"/>
  <xsl:param name="AccountID"/>
  <xsl:template match="/">
    <NewDataSet>
      <xsl:for-each select="//eb_trade_o2o/order | //eb_refund_o2o/refund">
        <RetailVouch>
          <sysstatus><xsl:value-of select="@status"/></sysstatus>
          <fchrECOrderID><xsl:value-of select="@autoid"/></fchrECOrderID>
          <fchrECOrderCode><xsl:value-of select="@code"/></fchrECOrderCode>
          <fchrCoECOrderCode><xsl:value-of select="@refund"/></fchrCoECOrderCode>
          <fchrCoExpressCode><xsl:value-of select="@sid"/></fchrCoExpressCode>
          <fchrCoECOMobileNo><xsl:value-of select="@refund_mobile"/></fchrCoECOMobileNo>
          <fchrECTradeCode><xsl:value-of select="@tid"/></fchrECTradeCode>
          <fdtmECTrade><xsl:value-of select="@created"/></fdtmECTrade>
          <fchrCusPerson><xsl:value-of select="@receiver_name"/></fchrCusPerson>
          <fchrMobileNo><xsl:value-of select="@receiver_mobile"/></fchrMobileNo>
          <fchrDeliverAdd><xsl:value-of select="@receiver_address"/></fchrDeliverAdd>
          <fchrPostalCode><xsl:value-of select="@receiver_zip"/></fchrPostalCode>
          <fchrMemberNo><xsl:value-of select="@buyer_nick"/></fchrMemberNo>
          <fchrPickupCode><xsl:value-of select="@pickupcode"/></fchrPickupCode>
          <fchrECGatheringMode><xsl:value-of select="@paymode"/></fchrECGatheringMode>
          <fbitOfflinePointed>1</fbitOfflinePointed>
          <fintWechatID/>
          <flotQuantitySum><xsl:value-of select="sum(entry/@quantity)"/></flotQuantitySum>
          <flotMoneySum><xsl:value-of select="sum(entry/@money)"/></flotMoneySum>
          <flotGatheringMoney><xsl:value-of select="sum(entry/@money)"/></flotGatheringMoney>
        </RetailVouch>
      </xsl:for-each>
      <xsl:for-each select="//eb_trade_o2o/order/entry | //eb_refund_o2o/refund/entry">
        <RetailVouchDetail>
          <fchrECOrderID><xsl:value-of select="../@autoid"/></fchrECOrderID>
          <fchrECOrderDetailID><xsl:value-of select="@autoid"/></fchrECOrderDetailID>
          <存货id><xsl:value-of select="translate(ext:GetInventoryID($AccountID, @cinvcode), '{}', '')"/></存货id>
          <存货编码><xsl:value-of select="@cinvcode"/></存货编码>
          <存货名称><xsl:value-of select="@cinvname"/></存货名称>
          <计量单位/>
          <fchrUnitID/>
          <商品模式>2</商品模式>
          <flotQuantity><xsl:value-of select="@quantity"/></flotQuantity>
          <零售价><xsl:value-of select="@price"/></零售价>
          <flotQuotePrice><xsl:value-of select="@price"/></flotQuotePrice>
          <flotPrice><xsl:value-of select="@price"/></flotPrice>
          <flotMoney><xsl:value-of select="@money"/></flotMoney>
          <fchrFree1><xsl:value-of select="@cfree1"/></fchrFree1>
          <fchrFree2><xsl:value-of select="@cfree2"/></fchrFree2>
          <fchrFree3><xsl:value-of select="@cfree3"/></fchrFree3>
          <fchrFree4><xsl:value-of select="@cfree4"/></fchrFree4>
          <fchrFree5><xsl:value-of select="@cfree5"/></fchrFree5>
          <fchrFree6><xsl:value-of select="@cfree6"/></fchrFree6>
          <fchrFree7><xsl:value-of select="@cfree7"/></fchrFree7>
          <fchrFree8><xsl:value-of select="@cfree8"/></fchrFree8>
          <fchrFree9><xsl:value-of select="@cfree9"/></fchrFree9>
          <fchrFree10><xsl:value-of select="@cfree10"/></fchrFree10>
        </RetailVouchDetail>
      </xsl:for-each>
    </NewDataSet>
  </xsl:template>
</xsl:stylesheet>
