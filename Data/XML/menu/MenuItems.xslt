<?xml version="1.0" encoding="utf-8"?>
<!-- Turns the menu query's rows (NewDataSet/Table: viewMenu joined with SubMenu and the operator's
     Authority rows) into the business menu the main window reads: root/rootitem for the top items
     (fintGrade 0), childitem for the items under them (by fchrSuperName), nested, each level in
     fintIndex order. An item is enabled when the operator has the right to it (fchrMenuAssigned);
     a top item is left out when the operator has no right to anything under it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" encoding="utf-8" indent="no"/>
  <xsl:key name="children" match="Table" use="fchrSuperName"/>

  <xsl:template match="/">
    <root>
      <xsl:for-each select="NewDataSet/Table[fintGrade = 0 or not(fchrSuperName) or fchrSuperName = '']">
        <xsl:sort select="fintIndex" data-type="number"/>
        <xsl:variable name="code" select="fchrMenuName"/>
        <xsl:if test="../Table[starts-with(fchrMenuName, $code) and string(fchrMenuAssigned) != '']">
          <rootitem title="{fchrTitle}" condition="{fchrExpr}">
            <xsl:apply-templates select="key('children', fchrMenuName)">
              <xsl:sort select="fintIndex" data-type="number"/>
            </xsl:apply-templates>
          </rootitem>
        </xsl:if>
      </xsl:for-each>
    </root>
  </xsl:template>

  <xsl:template match="Table">
    <childitem title="{fchrTitle}" name="{fchrMenuName}" type="{fchrType}" assembly="{fchrAssembly}"
               classtype="{fchrClassType}" template="{fchrTemplate}" uitype="{fchrUIType}"
               helplink="{fchrHelpLink}" condition="{fchrExpr}">
      <xsl:attribute name="enabled">
        <xsl:choose>
          <xsl:when test="string(fchrMenuAssigned) != ''">true</xsl:when>
          <xsl:otherwise>false</xsl:otherwise>
        </xsl:choose>
      </xsl:attribute>
      <xsl:apply-templates select="key('children', fchrMenuName)">
        <xsl:sort select="fintIndex" data-type="number"/>
      </xsl:apply-templates>
    </childitem>
  </xsl:template>
</xsl:stylesheet>
