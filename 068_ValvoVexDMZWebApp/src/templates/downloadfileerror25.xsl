<?xml version="1.0" encoding="utf-8"?>
<!-- An error page of the site's other pages (plainest form): the message the page gives. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/Worksheet">
    <html>
      <head><title>Error</title></head>
      <body>
        <h1>Error</h1>
        <p class="statusError"><xsl:value-of select="Message"/></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
