<?xml version="1.0" encoding="utf-8"?>
<!-- SysCheck (057): the drives of a host with less free space than the minimum. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">
    <xsl:value-of select="hostname"/>: drives with less than <xsl:value-of select="minimumfreespaceMB"/> MB free<xsl:text>&#10;</xsl:text>
    <xsl:for-each select="drive"><xsl:value-of select="id"/><xsl:text> </xsl:text><xsl:value-of select="freespace"/><xsl:text>&#10;</xsl:text></xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
