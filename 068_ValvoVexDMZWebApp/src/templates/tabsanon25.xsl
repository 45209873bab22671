<?xml version="1.0" encoding="utf-8"?>
<!-- The site's header (plainest form): the organization, linked to the site's start page at Target. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <div class="header"><a href="{Target}human.aspx"><xsl:value-of select="OrgName"/></a></div>
  </xsl:template>
</xsl:stylesheet>
