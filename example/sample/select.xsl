<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="MINQTY" select="1"/>
  <xsl:template match="/orders">
    <selected>
      <xsl:copy-of select="order[@qty &gt;= $MINQTY]"/>
    </selected>
  </xsl:template>
</xsl:stylesheet>
