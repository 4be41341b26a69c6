<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's mail with the code that signs a document (RNFrmPdfSign.sendOTP), read from
     storage (pathBase/Docs/DEMO): the code goes in LINK, the signer's document in NOMBRES. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/DATOS">
    <html><body>
      <p>Su codigo de verificacion para firmar el documento <xsl:value-of select="NDOCUMENTO"/> es <b><xsl:value-of select="LINK"/></b>.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
