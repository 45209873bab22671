<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the ActiveX wizard (the class ID and object name the page was given) is installed; the guest goes on with it or without it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <object id="{ObjectName}" classid="clsid:{ObjectClassID}"></object>
    <p><a href="{Target}">Continue with the wizard</a></p>
    <p><a href="{Target}&amp;NoWiz=1">Continue without the wizard</a></p>
  </xsl:template>
</xsl:stylesheet>
