<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: a self-provisioned guest's upload is done (or the guest signed off). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <xsl:if test="PackageSent = '1'"><p>Your package was sent.</p></xsl:if>
    <p><a href="{HumanTarget}">Continue</a></p>
  </xsl:template>
</xsl:stylesheet>
