<?xml version="1.0" encoding="utf-8"?>
<!-- The monitor's dashboard (plainest form): who is signed on, the site (Target) and the sign-out link. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <div class="dashboard">
      <table>
        <tr><th>Organization</th><td><xsl:value-of select="OrgName"/> (<xsl:value-of select="InstID"/>)</td></tr>
        <tr><th>Username</th><td><xsl:value-of select="LoginName"/></td></tr>
        <tr><th>Name</th><td><xsl:value-of select="RealName"/></td></tr>
        <tr><th>E-mail</th><td><xsl:value-of select="Email"/></td></tr>
        <tr><th>Permission</th><td><xsl:value-of select="Permission"/></td></tr>
      </table>
      <p><a href="{Target}human.aspx">Site</a> | <a href="{SignoutTargetUrl}">Sign out</a></p>
    </div>
  </xsl:template>
</xsl:stylesheet>
