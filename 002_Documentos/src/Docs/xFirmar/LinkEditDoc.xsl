<?xml version="1.0" encoding="utf-8"?>
<!-- The mail with the link to fill in a document (RNFrmPdfSign.linkEditDoc), read from storage
     (pathBase/Docs/xFirmar): the signer's name, the document and its link. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/DATOS">
    <html><body>
      <p>Hola <xsl:value-of select="NOMBRES"/>: tiene el documento <xsl:value-of select="NDOCUMENTO"/> por diligenciar.</p>
      <p>Diligencielo en <a href="{LINK}"><xsl:value-of select="LINK"/></a></p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
