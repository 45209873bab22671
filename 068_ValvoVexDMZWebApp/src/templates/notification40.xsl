<?xml version="1.0" encoding="utf-8"?>
<!-- 066 DelayedNotifications, text mail to a sender: each package's delivery receipts, who read it or downloaded which attachment, when (HTML: notification41). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/root">
    <xsl:value-of select="MyRealName"/><xsl:text> (</xsl:text><xsl:value-of select="MyLoginName"/><xsl:text>), </xsl:text>
    <xsl:value-of select="InstName"/><xsl:text>&#10;</xsl:text>
    <xsl:for-each select="Package">
      <xsl:text>&#10;</xsl:text><xsl:value-of select="Subject"/><xsl:text>  </xsl:text><xsl:value-of select="SendStamp"/><xsl:text>  </xsl:text>
      <xsl:value-of select="/root/siLockURL"/>/human.aspx?OrgID=<xsl:value-of select="/root/InstID"/>&amp;Arg12=msghistory&amp;Arg06=<xsl:value-of select="ID"/><xsl:text>&#10;</xsl:text>
      <xsl:for-each select="Events/Event">
        <xsl:text>  </xsl:text><xsl:value-of select="Type"/><xsl:text>  </xsl:text><xsl:value-of select="Stamp"/><xsl:text>  </xsl:text><xsl:value-of select="Recipient/RealName"/>
        <xsl:for-each select="Attachment">
          <xsl:text>  </xsl:text><xsl:value-of select="OriginalFilename"/><xsl:text>  </xsl:text><xsl:value-of select="NiceFileSize"/><xsl:text> bytes</xsl:text>
        </xsl:for-each>
        <xsl:text>&#10;</xsl:text>
      </xsl:for-each>
    </xsl:for-each>
    <xsl:text>&#10;</xsl:text><xsl:value-of select="NoteSig"/><xsl:text>&#10;</xsl:text>
  </xsl:template>
</xsl:stylesheet>
