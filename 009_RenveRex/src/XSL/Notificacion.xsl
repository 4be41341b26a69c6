<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's notice of an application (frmEnviarMensajes.generarCorreo's attachment),
     read from storage (pathBase/XSL): the applicant and the application's amount and state. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/SOLICITUD">
    <html><body>
      <h1>Solicitud <xsl:value-of select="@IdSolicitud"/></h1>
      <p>Solicitante: <xsl:value-of select="@Nombres"/> (<xsl:value-of select="@TDoc"/> <xsl:value-of select="@NDoc"/>)</p>
      <p>Valor solicitado: <xsl:value-of select="@Valor"/> - Estado: <xsl:value-of select="@Estado"/></p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
