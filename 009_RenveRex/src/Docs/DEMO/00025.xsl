<?xml version="1.0" encoding="utf-8"?>
<!-- The demo company's amortization table of a loan (FRNKatios.generarPDFs, lote 3, read from storage
     as pathBase/Docs/DEMO/00025.xsl, the folder of LIBRANZA's DOC Amortizacion): the loan and its instalments. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/EXTRACTO">
    <html><body>
      <h1>Tabla de amortizacion del prestamo <xsl:value-of select="PRESTAMO/ENCABEZADO/IdPrestamo"/></h1>
      <p>Deudor: <xsl:value-of select="PRESTAMO/ENCABEZADO/DEUDOR/Nombre"/> (<xsl:value-of select="PRESTAMO/ENCABEZADO/DEUDOR/NDoc"/>)</p>
      <p>Capital <xsl:value-of select="PRESTAMO/ENCABEZADO/CapitalSolicitado"/> al <xsl:value-of select="PRESTAMO/ENCABEZADO/Intereses"/>% en
        <xsl:value-of select="PRESTAMO/ENCABEZADO/Plazo"/> cuotas; expedida el <xsl:value-of select="FGENERACION"/>, proyectada al <xsl:value-of select="FPROYECCION"/></p>
      <table>
        <tr><th>Cuota</th><th>Vence</th><th>Capital</th><th>Interes</th><th>Cuota</th><th>Saldo</th></tr>
        <xsl:for-each select="PRESTAMO/AmortizacionInicial/Cuota">
          <tr><td><xsl:value-of select="@NoCuota"/></td><td><xsl:value-of select="@FechaVencimiento"/></td><td><xsl:value-of select="@Capital"/></td>
            <td><xsl:value-of select="@Interes"/></td><td><xsl:value-of select="@CuotaCorriente"/></td><td><xsl:value-of select="@Saldo"/></td></tr>
        </xsl:for-each>
      </table>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
