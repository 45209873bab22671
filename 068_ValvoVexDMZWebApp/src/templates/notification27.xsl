<?xml version="1.0" encoding="utf-8"?>
<!-- 010 EmailNotify, text mail to an uploader: the files they uploaded, by folder (HTML: notification30). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">
    <xsl:value-of select="MyRealName"/><xsl:text> (</xsl:text><xsl:value-of select="MyLoginName"/><xsl:text>), </xsl:text>
    <xsl:value-of select="InstitutionName"/><xsl:text>: </xsl:text><xsl:value-of select="NewFileCount"/><xsl:text> file(s) uploaded&#10;</xsl:text>
    <xsl:for-each select="Folder">
      <xsl:text>&#10;</xsl:text><xsl:value-of select="@Path"/><xsl:text>  </xsl:text>
      <xsl:value-of select="/X/siLockURL"/>/human.aspx?OrgID=<xsl:value-of select="/X/InstID"/>&amp;Arg12=folder&amp;Arg06=<xsl:value-of select="File/FolderID"/><xsl:text>&#10;</xsl:text>
      <xsl:for-each select="File">
        <xsl:text>  </xsl:text><xsl:value-of select="OriginalFileName"/><xsl:text>  </xsl:text><xsl:value-of select="NiceFileSize"/>
        <xsl:text> bytes  </xsl:text><xsl:value-of select="UploadStamp"/><xsl:text>  </xsl:text><xsl:value-of select="UploadComment"/><xsl:text>&#10;</xsl:text>
      </xsl:for-each>
    </xsl:for-each>
    <xsl:text>&#10;</xsl:text><xsl:value-of select="siLockURL"/><xsl:text>&#10;&#10;</xsl:text><xsl:value-of select="NoteSig"/><xsl:text>&#10;</xsl:text>
  </xsl:template>
</xsl:stylesheet>
