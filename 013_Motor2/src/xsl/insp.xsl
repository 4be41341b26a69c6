<?xml version="1.0" encoding="utf-8"?>
<!-- The restrictive-list check (Inspektor) of an applicant as the page that OriginarRN turns into
     the PDF "PDF Inspektor": its state and the lists where the document was found, or the
     bureau's state when it gave no answer. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/">
    <html><body>
      <h2>Consulta de listas restrictivas</h2>
      <xsl:for-each select="DATACREDITO/ESTADO"><p>Estado de la consulta: <xsl:value-of select="."/></p></xsl:for-each>
      <xsl:for-each select="RESPUESTA/INSPEKTOR">
        <p>Estado: <xsl:value-of select="ESTADO"/></p>
        <table border="1">
          <tr><th>Documento</th><th>Lista</th><th>Descripci&#243;n</th></tr>
          <xsl:for-each select="COINCIDENCIAS/REG">
            <tr><td><xsl:value-of select="@NUMERODOCUMENTO"/></td><td><xsl:value-of select="@NUMLISTA"/></td><td><xsl:value-of select="@LISTA"/></td></tr>
          </xsl:for-each>
        </table>
      </xsl:for-each>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
