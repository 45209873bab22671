<?xml version="1.0" encoding="utf-8"?>
<!-- The monitor's user bar (plainest form): the signed-on user and the sign-out link (SignoutTargetUrl). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <div class="userbar"><xsl:value-of select="RealName"/> (<xsl:value-of select="LoginName"/>) |
      <a href="{SignoutTargetUrl}">Sign out</a></div>
  </xsl:template>
</xsl:stylesheet>
