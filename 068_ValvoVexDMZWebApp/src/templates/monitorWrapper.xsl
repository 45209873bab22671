<?xml version="1.0" encoding="utf-8"?>
<!-- The monitor's page (plainest form): the organization and the signed-on user, then the
     header and content the monitor handler made (markup, written as it is). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/root">
    <html>
      <head>
        <title>Monitor - <xsl:value-of select="OrgName"/></title>
        <link rel="stylesheet" type="text/css" href="{StylesheetPath}"/>
      </head>
      <body>
        <xsl:value-of select="Header" disable-output-escaping="yes"/>
        <h1><xsl:value-of select="OrgName"/></h1>
        <p>Signed on as <xsl:value-of select="UserRealName"/></p>
        <xsl:value-of select="Content" disable-output-escaping="yes"/>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
