<?xml version="1.0" encoding="utf-8"?>
<!-- The loan simulator's mail (Mensajeria/enviarMailSimulador, RNMensajeria.GetXMLImpresion), read from
     storage (pathBase/Docs/SFD): the simulation's configuration (SEC, its parameters SDC, the instalment
     CuotaCorriente) and the rows of the amortization the caller sends. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/Respuesta">
    <html><body>
      <h3><xsl:value-of select="SEC/@DescripcionConf"/></h3>
      <p>Cuota: <xsl:value-of select="SEC/@CuotaCorriente"/></p>
      <ul>
        <xsl:for-each select="SEC[1]/SDC"><li><xsl:value-of select="@descripcion"/>: <xsl:value-of select="@nValor"/></li></xsl:for-each>
      </ul>
      <table>
        <xsl:for-each select=".//*[*][not(*/*)][not(ancestor-or-self::SEC)]">
          <tr><xsl:for-each select="*"><td><xsl:value-of select="."/></td></xsl:for-each></tr>
        </xsl:for-each>
      </table>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
