<?xml version="1.0" encoding="utf-8"?>
<!-- SysCheck (057): organizations whose key rotation is paused, each with its link. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">
    <xsl:value-of select="timestamp"/><xsl:text>&#10;</xsl:text>
    <xsl:for-each select="orgs/org"><xsl:value-of select="orgName"/>: <xsl:value-of select="orgLink"/><xsl:text>&#10;</xsl:text></xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
