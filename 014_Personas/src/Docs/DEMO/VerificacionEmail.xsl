<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's verification and invitation mail (RNPersona.armarHtmlVerificacion), read
     from storage (pathBase/Docs/DEMO): the person's name and the code that verifies the contact. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/DATOS">
    <html><body>
      <p>Hola <xsl:value-of select="NOMBRE"/>: <xsl:value-of select="EMPRESA"/> te invita a registrarte.</p>
      <p>Tu codigo de verificacion es <b><xsl:value-of select="CODIGO"/></b>; usalo en <xsl:value-of select="URL"/>.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
