<?xml version="1.0" encoding="utf-8"?>
<!-- A page's status line: its severity and message. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <p class="{Severity}"><xsl:value-of select="Severity"/>: <xsl:value-of select="Message"/></p>
  </xsl:template>
</xsl:stylesheet>
