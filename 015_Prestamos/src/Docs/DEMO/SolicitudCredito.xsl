<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's notice of a new credit application to its credit desk
     (RNSolicitud.enviar_correos_solicitud_credito), read from storage (pathBase/Docs/DEMO). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/CORREO">
    <html><body>
      <p>Nueva solicitud de credito de <xsl:value-of select="Persona/Nombres"/> (<xsl:value-of select="Persona/TipoDoc"/>
        <xsl:text> </xsl:text><xsl:value-of select="Persona/NoDoc"/>).</p>
      <p>Producto <xsl:value-of select="Solicitud/Producto"/>, valor <xsl:value-of select="Solicitud/Valor"/>,
        plazo <xsl:value-of select="Solicitud/Plazo"/> meses.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
