<?xml version="1.0" encoding="utf-8"?>
<!-- The bureau's (Datacredito) report on an applicant as the page that OriginarRN turns into the
     PDF "PDF Datacrédito": the score, the identification and the obligations, or the bureau's state
     when it gave no report. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/">
    <html><body>
      <h2>Informe Datacr&#233;dito</h2>
      <xsl:for-each select="DATACREDITO/ESTADO"><p>Estado de la consulta: <xsl:value-of select="."/></p></xsl:for-each>
      <xsl:for-each select="Informes/Informe">
        <p>Identificaci&#243;n: <xsl:value-of select="NaturalNacional/Identificacion/@numero"/>
           (expedida <xsl:value-of select="NaturalNacional/Identificacion/@fechaExpedicion"/>)</p>
        <p>Puntaje: <xsl:value-of select="Score/@puntaje"/></p>
        <p>Alertas: <xsl:value-of select="count(Alerta)"/></p>
        <table border="1">
          <tr><th>Obligaci&#243;n</th><th>Entidad</th><th>Estado</th></tr>
          <xsl:for-each select="CuentaCartera|TarjetaCredito">
            <tr><td><xsl:value-of select="name()"/></td><td><xsl:value-of select="@entidad"/></td><td><xsl:value-of select="Estados/EstadoCuenta/@codigo"/></td></tr>
          </xsl:for-each>
        </table>
      </xsl:for-each>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
