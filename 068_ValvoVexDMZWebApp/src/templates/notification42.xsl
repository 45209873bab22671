<?xml version="1.0" encoding="utf-8"?>
<!-- 049 DeletePendingUsers: user counts near their limits, to the organization's admins. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/worksheet">
    <xsl:value-of select="RealName"/>, user counts at <xsl:value-of select="InstitutionName"/> (<xsl:value-of select="siLockURL"/>):
<xsl:for-each select="UserCount">- <xsl:value-of select="WhatUser"/>: <xsl:value-of select="HowManyNow"/> of <xsl:value-of select="HowMany"/> (<xsl:value-of select="WhichLimit"/>)
</xsl:for-each>
    <xsl:value-of select="NoteSig"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="TechName"/>, <xsl:value-of select="TechPhone"/>, <xsl:value-of select="TechEmail"/>
  </xsl:template>
</xsl:stylesheet>
