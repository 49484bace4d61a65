<?xml version="1.0" encoding="utf-8"?>
<!-- The store's paid online order (the sale with its lines and payment, as the store uploads it) for the
     back system: a sale takes the order (eb_o2o_update, o2o_status 1: delivered to the buyer in the store),
     a return (fbitNegative 1) closes the buyer's refund (o2o_refund, with the store's return voucher). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" encoding="utf-8"/>
  <xsl:param name="EAICode"/>
  <xsl:template match="/">
    <xsl:variable name="head" select="//RetailVouch[1]"/>
    <xsl:choose>
      <xsl:when test="$head/fbitNegative = '1'">
        <ufinterface roottag="o2o_refund" paginate="0" source="RM" receiver="u8" version="2.0" family="电商订单中心" sender="{$EAICode}" proc="Add">
          <o2o_refund>
            <header>
              <outid><xsl:value-of select="$head/fchrCode"/></outid>
              <autoid><xsl:value-of select="$head/fchrECOrderID"/></autoid>
              <refundCode><xsl:value-of select="$head/fchrCoECOrderCode"/></refundCode>
              <money><xsl:value-of select="sum(//GatheringVouchDetail/flotMoney)"/></money>
              <memo><xsl:value-of select="//GatheringVouch[1]/fchrMemo"/></memo>
            </header>
          </o2o_refund>
        </ufinterface>
      </xsl:when>
      <xsl:otherwise>
        <ufinterface roottag="eb_o2o_update" paginate="0" source="RM" receiver="u8" version="2.0" family="电商订单中心" sender="{$EAICode}" proc="Add">
          <eb_o2o_update>
            <header>
              <outid><xsl:value-of select="$head/fchrCode"/></outid>
              <autoid><xsl:value-of select="$head/fchrECOrderID"/></autoid>
              <o2o_status>1</o2o_status>
              <money><xsl:value-of select="sum(//GatheringVouchDetail/flotMoney)"/></money>
              <memo><xsl:value-of select="//GatheringVouch[1]/fchrMemo"/></memo>
            </header>
            <body>
              <xsl:for-each select="//RetailVouchDetail">
                <entry>
                  <autoid><xsl:value-of select="fchrECOrderDetailID"/></autoid>
                  <cinvcode><xsl:value-of select="fchrItemCode"/></cinvcode>
                  <quantity><xsl:value-of select="flotQuantity"/></quantity>
                  <money><xsl:value-of select="flotMoney"/></money>
                </entry>
              </xsl:for-each>
            </body>
          </eb_o2o_update>
        </ufinterface>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
