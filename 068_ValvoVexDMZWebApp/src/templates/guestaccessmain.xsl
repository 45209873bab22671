<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the page around the guest's header, status and form (plainest form). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/root">
    <html>
      <head><title>Guest access</title></head>
      <body>
        <div class="header"><xsl:value-of select="Header" disable-output-escaping="yes"/></div>
        <div class="status"><xsl:value-of select="Status" disable-output-escaping="yes"/></div>
        <div class="content"><xsl:value-of select="Content" disable-output-escaping="yes"/></div>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
