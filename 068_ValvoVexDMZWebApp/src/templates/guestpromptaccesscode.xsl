<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the guest enters a package's access code and password. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <form method="post" action="{Target}">
      <input type="hidden" name="transaction" value="msgpassword"/>
      <p>Access code: <input type="text" name="Arg06"/></p>
      <p>Password: <input type="password" name="Arg01"/></p>
      <p><input type="submit" value="Open package"/></p>
    </form>
  </xsl:template>
</xsl:stylesheet>
