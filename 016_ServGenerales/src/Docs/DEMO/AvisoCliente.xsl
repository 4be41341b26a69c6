<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's notice to a customer (Mensajeria/enviarNotificacion, WE8Generales
     RNGeneral.enviarNotificacion), read from storage (pathBase/Docs/DEMO): the data the caller sends. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/Respuesta">
    <html><body>
      <p>Hola <xsl:value-of select="Nombre"/>:</p>
      <p><xsl:value-of select="Aviso"/></p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
