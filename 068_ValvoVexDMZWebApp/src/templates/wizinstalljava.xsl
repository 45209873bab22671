<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the Java wizard is installed; the guest goes on to the package with it or without it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <p><a href="{Target}">Continue with the wizard</a></p>
    <p><a href="{Target}&amp;NoWiz=1">Continue without the wizard</a></p>
  </xsl:template>
</xsl:stylesheet>
