<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="PRICEFILE"/>
  <xsl:variable name="prices" select="document($PRICEFILE)/prices"/>
  <xsl:template match="/selected">
    <invoice>
      <xsl:for-each select="order">
        <line item="{@item}" qty="{@qty}" total="{@qty * $prices/price[@item = current()/@item]}"/>
      </xsl:for-each>
    </invoice>
  </xsl:template>
</xsl:stylesheet>
