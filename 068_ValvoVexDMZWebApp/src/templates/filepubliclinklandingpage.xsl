<?xml version="1.0" encoding="utf-8"?>
<!-- The landing page of a public download link: the file and its download link, or why there is none. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <html>
      <head><title>Download</title></head>
      <body>
        <img src="{Logo}" alt=""/>
        <xsl:choose>
          <xsl:when test="FilePublicLink/DownloadURL">
            <h1><xsl:value-of select="FilePublicLink/FileName"/></h1>
            <p><xsl:value-of select="FilePublicLink/FileSize"/> bytes, available until <xsl:value-of select="FilePublicLink/ExpirationDate"/></p>
            <p><a href="{FilePublicLink/DownloadURL}">Download</a></p>
          </xsl:when>
          <xsl:otherwise>
            <p class="error">This link is not available. <xsl:value-of select="FilePublicLink/Error"/></p>
          </xsl:otherwise>
        </xsl:choose>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
