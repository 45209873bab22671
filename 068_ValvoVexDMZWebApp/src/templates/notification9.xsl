<?xml version="1.0" encoding="utf-8"?>
<!-- 039 ArchiveMessages: receipt to the sender of a package removed before its recipients read it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/root">
    <xsl:value-of select="UploadUserRealname"/> (<xsl:value-of select="UploadUserLoginName"/>), your package "<xsl:value-of select="UploadComment"/>" (<xsl:value-of select="ID"/>) at <xsl:value-of select="InstitutionName"/> was removed unread by:
<xsl:for-each select="Owner">- <xsl:value-of select="RealName"/> (<xsl:value-of select="LoginName"/>)
</xsl:for-each>
    <xsl:value-of select="siLockURL"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="NoteSig"/>
    <xsl:text>&#10;</xsl:text>
    <xsl:value-of select="TechName"/>, <xsl:value-of select="TechPhone"/>, <xsl:value-of select="TechEmail"/>
  </xsl:template>
</xsl:stylesheet>
