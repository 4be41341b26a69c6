<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's report of processes drawn from the XML posted (ReporteBI/genReporteFromXML),
     read from storage (pathBase/Docs/DEMO) by its template RPT-XML (CodReportes, Tipo 3). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/">
    <html><body><table>
      <xsl:for-each select="//PROCESO"><tr><td><xsl:value-of select="@Ctivo"/></td><td><xsl:value-of select="@Estado"/></td></tr></xsl:for-each>
    </table></body></html>
  </xsl:template>
</xsl:stylesheet>
