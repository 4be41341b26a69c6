<?xml version="1.0" encoding="utf-8"?>
<!-- The demo store's notice of a customer's new neighbourhood (RNM3Maestro.armarHtmlRegistrarColonia),
     read from storage (pathBase/Docs/DEMO) and mailed to the store's MAILRC address. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/DATOS">
    <html><body>
      <p>Un cliente pide registrar la colonia <b><xsl:value-of select="COLONIA"/></b> (codigo postal <xsl:value-of select="CODPOSTAL"/>, estado <xsl:value-of select="ESTADO"/>).</p>
      <p>Direccion: <xsl:value-of select="LINEA"/>. Cliente <xsl:value-of select="NDOC"/>, telefono <xsl:value-of select="TELEFONO"/>.</p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
