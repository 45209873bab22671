<?xml version="1.0" encoding="utf-8"?>
<!-- SysCheck (057): the DisableEncryption value of a host is not valid. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X">DisableEncryption value not valid on <xsl:value-of select="hostname"/></xsl:template>
</xsl:stylesheet>
