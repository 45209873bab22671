<?xml version="1.0" encoding="utf-8"?>
<!-- 049 DeletePendingUsers: notice to a user whose account has expired. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/worksheet">
    <xsl:value-of select="RealName"/> (<xsl:value-of select="LoginName"/>), your account at <xsl:value-of select="InstitutionName"/> expired on <xsl:value-of select="DateString"/> <xsl:text> </xsl:text><xsl:value-of select="TimeString"/>. <xsl:value-of select="siLockURL"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="NoteSig"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="TechName"/>, <xsl:value-of select="TechPhone"/>, <xsl:value-of select="TechEmail"/>
  </xsl:template>
</xsl:stylesheet>
