<?xml version="1.0" encoding="utf-8"?>
<!-- webpost.aspx: the page a web form's poster sees after the post was accepted (plainest form). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/Worksheet">
    <html>
      <head>
        <title>Form received</title>
        <xsl:if test="ResponseTime != '0' and ResponsePath != ''">
          <meta http-equiv="refresh" content="{ResponseTime};url={ResponsePath}"/>
        </xsl:if>
      </head>
      <body>
        <xsl:if test="FolderBanner != '0'"><img src="{FolderBanner}" alt=""/></xsl:if>
        <h1>Form received</h1>
        <div class="message"><xsl:value-of select="Message" disable-output-escaping="yes"/></div>
        <p>Tracking number: <span class="trackingid"><xsl:value-of select="TrackingID"/></span></p>
        <xsl:if test="ResponsePath != ''"><p><a href="{ResponsePath}">Continue</a></p></xsl:if>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
