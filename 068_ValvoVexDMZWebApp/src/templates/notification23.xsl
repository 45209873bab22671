<?xml version="1.0" encoding="utf-8"?>
<!-- 049 DeletePendingUsers: report to an admin of the users expired (Notified 10) or warned (20). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/worksheet">
    <xsl:value-of select="RealName"/>, user accounts at <xsl:value-of select="InstitutionName"/> (<xsl:value-of select="siLockURL"/>):
<xsl:for-each select="user">- <xsl:value-of select="RealName"/> (<xsl:value-of select="LoginName"/>): <xsl:choose><xsl:when test="Notified=20">expires in <xsl:value-of select="ExpirationWarnTime"/> days</xsl:when><xsl:otherwise>expired</xsl:otherwise></xsl:choose>
<xsl:text>&#10;</xsl:text>
</xsl:for-each>
    <xsl:value-of select="NoteSig"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="TechName"/>, <xsl:value-of select="TechPhone"/>, <xsl:value-of select="TechEmail"/>
  </xsl:template>
</xsl:stylesheet>
