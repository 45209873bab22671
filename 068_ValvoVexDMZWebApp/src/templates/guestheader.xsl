<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the guest's header (organization, guest address, sign-off). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <p><xsl:value-of select="OrgName"/>
      <xsl:if test="Email != ''"> - <xsl:value-of select="Email"/> -
        <a href="{Target}&amp;transaction=signoff">Sign off</a></xsl:if></p>
  </xsl:template>
</xsl:stylesheet>
