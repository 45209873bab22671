<?xml version="1.0" encoding="utf-8"?>
<!-- 021 PasswordAgeUsers: warning to a user whose password expires soon. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">
    <xsl:value-of select="RealName"/> (<xsl:value-of select="LoginName"/>), your password at <xsl:value-of select="InstitutionName"/> expires in <xsl:value-of select="PasswordDaysLeft"/> days (passwords last <xsl:value-of select="PasswordAgeTime"/> days). Change it at <xsl:value-of select="siLockURL"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="NoteSig"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="TechName"/>, <xsl:value-of select="TechPhone"/>, <xsl:value-of select="TechEmail"/>
  </xsl:template>
</xsl:stylesheet>
