<?xml version="1.0" encoding="utf-8"?>
<!-- SysCheck (057): the web server check after the configured repair process ran: status, message, process, the note and the failed requests. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">
    <xsl:value-of select="hostname"/>, <xsl:value-of select="timestamp"/>: <xsl:value-of select="errormsg"/><xsl:text>&#10;</xsl:text>
    <xsl:value-of select="process"/>: <xsl:value-of select="status"/><xsl:text>&#10;</xsl:text>
    <xsl:value-of select="text()"/><xsl:text>&#10;</xsl:text>
    <xsl:apply-templates select="weberror"/>
  </xsl:template>
  <xsl:template match="weberror">
    <xsl:value-of select="transaction"/>, <xsl:value-of select="timestamp"/><xsl:if test="sameerror = 1"> and <xsl:value-of select="timestamp2"/></xsl:if>: <xsl:value-of select="errmsg"/><xsl:text>&#10;</xsl:text>
  </xsl:template>
</xsl:stylesheet>
