<?xml version="1.0" encoding="UTF-8"?>
<!-- Cadena original in its plainest form: "||", then the value of every attribute of the
     comprobante and of all its descendants (complements included) in document order, each with
     its white space normalized and joined by "|", then "||". Sello, Certificado, the xsi
     attributes (schemaLocation) and the tfd:TimbreFiscalDigital, which the PAC adds after the
     seal, are left out. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:template match="/">
    <xsl:text>||</xsl:text>
    <xsl:for-each select="/*/descendant-or-self::*/@*[local-name() != 'Sello' and local-name() != 'Certificado' and namespace-uri() != 'http://www.w3.org/2001/XMLSchema-instance' and namespace-uri(..) != 'http://www.sat.gob.mx/TimbreFiscalDigital']">
      <xsl:if test="position() &gt; 1">|</xsl:if>
      <xsl:value-of select="normalize-space(.)"/>
    </xsl:for-each>
    <xsl:text>||</xsl:text>
  </xsl:template>
</xsl:stylesheet>
