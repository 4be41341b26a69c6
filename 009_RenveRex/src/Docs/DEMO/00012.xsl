<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's statement of a loan (FRNKatios.generarPDFs, lote 2, read from storage as
     pathBase/Docs/DEMO/00012.xsl, the folder of LIBRANZA's DOC Extracto): its balances at the cut
     and the instalments with what was applied to them. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/EXTRACTO">
    <html><body>
      <h1>Extracto del prestamo <xsl:value-of select="PRESTAMO/ENCABEZADO/IdPrestamo"/></h1>
      <p>Deudor: <xsl:value-of select="PRESTAMO/ENCABEZADO/NDOC"/>; expedido el <xsl:value-of select="FGENERACION"/></p>
      <p>Vence el <xsl:value-of select="FVENCIMIENTO"/>, proyectado al <xsl:value-of select="FPROYECCION"/></p>
      <p>Saldo de capital <xsl:value-of select="PRESTAMO/SALDOSCORTE/@SaldoCapital"/>, valor a pagar <xsl:value-of select="PRESTAMO/CUOTAAPAGAR/@TotalCuota"/></p>
      <table>
        <tr><th>Cuota</th><th>Vence</th><th>Capital</th><th>Interes</th><th>Cuota</th><th>Nuevo saldo</th></tr>
        <xsl:for-each select="RESPUESTA/Cuota">
          <tr><td><xsl:value-of select="@Cuota"/></td><td><xsl:value-of select="@Fc_Vcmto"/></td><td><xsl:value-of select="@Capital"/></td>
            <td><xsl:value-of select="@InteresInicial"/></td><td><xsl:value-of select="@ValorCuota"/></td><td><xsl:value-of select="@nvoSdo"/></td></tr>
        </xsl:for-each>
      </table>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
