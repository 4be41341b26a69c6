<?xml version="1.0" encoding="utf-8"?>
<!-- The body of the demo company's notice of an application (frmEnviarMensajes.generarCorreo). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/SOLICITUD">
    <html><body>
      <p>Estimado(a) <xsl:value-of select="@Nombres"/>: su solicitud <xsl:value-of select="@IdSolicitud"/> esta en estado <xsl:value-of select="@Estado"/>. Adjuntamos el detalle.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
