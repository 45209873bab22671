<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the guest, writing a package, installs the Java wizard or goes back to the package with or without it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <p><a href="{Target}&amp;Arg12=wizinstalljava">Install the Java wizard</a></p>
    <p><a href="{Target}&amp;Arg12=pkgcompose">Back to the package with the wizard</a></p>
    <p><a href="{Target}&amp;Arg12=pkgcompose&amp;NoWiz=1">Back to the package without the wizard</a></p>
  </xsl:template>
</xsl:stylesheet>
