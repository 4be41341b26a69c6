<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's mail to whoever applied for a credit (RNSolicitud.enviar_correos_solicitud_credito),
     read from storage (pathBase/Docs/DEMO); the verification code goes by SMS. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/CORREO">
    <html><body>
      <p>Hola <xsl:value-of select="Persona/Nombres"/>: recibimos tu solicitud de credito por
        <xsl:text> </xsl:text><xsl:value-of select="Solicitud/Valor"/> a <xsl:value-of select="Solicitud/Plazo"/> meses.</p>
      <p>Te enviamos por SMS al <xsl:value-of select="Persona/Celular"/> el codigo para verificarla.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
