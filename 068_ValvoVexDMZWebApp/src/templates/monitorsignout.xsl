<?xml version="1.0" encoding="utf-8"?>
<!-- The monitor's sign-out page (plainest form): sends the browser on to the site's sign-off at Target,
     which ends the session. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <meta http-equiv="refresh" content="0;url={Target}human.aspx?transaction=signoff"/>
    <p>Signing out: <a href="{Target}human.aspx?transaction=signoff">Sign off</a></p>
  </xsl:template>
</xsl:stylesheet>
