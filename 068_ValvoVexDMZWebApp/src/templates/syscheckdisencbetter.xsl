<?xml version="1.0" encoding="utf-8"?>
<!-- SysCheck (057): the DisableEncryption value of a host is valid again. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X"><xsl:value-of select="hostname"/>, <xsl:value-of select="timestamp"/>: DisableEncryption value valid again</xsl:template>
</xsl:stylesheet>
