<?xml version="1.0" encoding="utf-8"?>
<!-- 021 PasswordAgeUsers: report to an admin of the users whose passwords expired (Notified 0) or expire soon (1). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">
    <xsl:value-of select="RealName"/>, password expiration at <xsl:value-of select="InstitutionName"/> (<xsl:value-of select="siLockURL"/>):
<xsl:for-each select="user">- <xsl:value-of select="RealName"/> (<xsl:value-of select="LoginName"/>): <xsl:choose><xsl:when test="Notified=1">warned</xsl:when><xsl:otherwise>suspended</xsl:otherwise></xsl:choose>, passwords last <xsl:value-of select="PasswordAgeTime"/> days
</xsl:for-each>
    <xsl:value-of select="NoteSig"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="TechName"/>, <xsl:value-of select="TechPhone"/>, <xsl:value-of select="TechEmail"/>
  </xsl:template>
</xsl:stylesheet>
