<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's password recovery mail (RNPersona.armarHtmlRecuperacionClave), read from
     storage (pathBase/Docs/DEMO): the code that lets the person set a new password. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/DATOS">
    <html><body>
      <p>Recibimos una solicitud para recuperar la clave de <xsl:value-of select="EMAIL"/>.</p>
      <p>Tu codigo de recuperacion es <b><xsl:value-of select="CODIGO"/></b>.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
