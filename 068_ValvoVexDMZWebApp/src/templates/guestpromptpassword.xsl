<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the guest enters the password of the package named. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <form method="post" action="{Target}">
      <input type="hidden" name="transaction" value="msgpassword"/>
      <input type="hidden" name="Arg06" value="{AccessCode}"/>
      <xsl:if test="Message"><p>Package: <xsl:value-of select="Message/Subject"/> from <xsl:value-of select="Message/FromRealName"/></p></xsl:if>
      <p>Password: <input type="password" name="Arg01"/></p>
      <p><input type="submit" value="Open package"/></p>
    </form>
  </xsl:template>
</xsl:stylesheet>
