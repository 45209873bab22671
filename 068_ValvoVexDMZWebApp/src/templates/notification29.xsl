<?xml version="1.0" encoding="utf-8"?>
<!-- 010 EmailNotify, HTML mail to a user with access: the new files, by folder, and who uploaded them (text: notification26). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/X">
    <html>
      <body>
        <p><xsl:value-of select="MyRealName"/> (<xsl:value-of select="MyLoginName"/>), <xsl:value-of select="InstitutionName"/>: <xsl:value-of select="NewFileCount"/> new file(s)</p>
        <xsl:for-each select="Folder">
          <h3><a href="{/X/siLockURL}/human.aspx?OrgID={/X/InstID}&amp;Arg12=folder&amp;Arg06={File/FolderID}"><xsl:value-of select="@Path"/></a></h3>
          <table>
            <xsl:for-each select="File">
              <tr>
                <td><a href="{/X/siLockURL}/human.aspx?OrgID={/X/InstID}&amp;Arg12=filedetails&amp;Arg06={ID}"><xsl:value-of select="OriginalFileName"/></a></td>
                <td><xsl:value-of select="NiceFileSize"/> bytes</td>
                <td><xsl:value-of select="UploadUserRealName"/></td>
                <td><xsl:value-of select="UploadStamp"/></td>
                <td><xsl:value-of select="UploadComment"/></td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
        <p><a href="{siLockURL}"><xsl:value-of select="siLockURL"/></a></p>
        <p><xsl:value-of select="NoteSig"/></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
