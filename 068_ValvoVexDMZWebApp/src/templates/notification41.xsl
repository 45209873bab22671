<?xml version="1.0" encoding="utf-8"?>
<!-- 066 DelayedNotifications, HTML mail to a sender: each package's delivery receipts, who read it or downloaded which attachment, when (text: notification40). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/root">
    <html>
      <body>
        <p><xsl:value-of select="MyRealName"/> (<xsl:value-of select="MyLoginName"/>), <xsl:value-of select="InstName"/></p>
        <xsl:for-each select="Package">
          <h3><a href="{/root/siLockURL}/human.aspx?OrgID={/root/InstID}&amp;Arg12=msghistory&amp;Arg06={ID}"><xsl:value-of select="Subject"/></a>
            <xsl:text> </xsl:text><xsl:value-of select="SendStamp"/></h3>
          <table>
            <xsl:for-each select="Events/Event">
              <tr>
                <td><xsl:value-of select="Type"/></td>
                <td><xsl:value-of select="Stamp"/></td>
                <td><xsl:value-of select="Recipient/RealName"/></td>
                <td><xsl:value-of select="Attachment/OriginalFilename"/></td>
                <td><xsl:if test="Attachment"><xsl:value-of select="Attachment/NiceFileSize"/> bytes</xsl:if></td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
        <p><xsl:value-of select="NoteSig"/></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
