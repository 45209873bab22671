<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the guest's package (sender, subject, body, attachments) and a reply link. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <h1 class="subject"><xsl:value-of select="Message/Subject"/></h1>
    <p>From: <xsl:value-of select="Message/FromRealName"/>, <xsl:value-of select="Message/TimeStamp"/></p>
    <div class="body"><xsl:value-of select="Message/MsgXML/msg/body" disable-output-escaping="yes"/></div>
    <ul><xsl:for-each select="Message/MsgXML/msg/head/attachment">
      <li><xsl:value-of select="OriginalFilename"/> (<xsl:value-of select="FileSize"/> bytes)</li>
    </xsl:for-each></ul>
    <form method="post" action="{Target}">
      <input type="hidden" name="transaction" value="secmsgreply"/>
      <input type="hidden" name="Arg06" value="{AccessCode}"/>
      <input type="hidden" name="csrftoken" value="{CsrfToken}"/>
      <input type="submit" value="Reply"/>
    </form>
  </xsl:template>
</xsl:stylesheet>
