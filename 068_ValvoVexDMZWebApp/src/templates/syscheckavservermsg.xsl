<?xml version="1.0" encoding="utf-8"?>
<!-- SysCheck (057): a content scanner (antivirus or DLP) failed its test. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/X"><xsl:value-of select="hostname"/>, <xsl:value-of select="timestamp"/>: <xsl:value-of select="CSName"/> (<xsl:value-of select="ServerURL"/>) failed: <xsl:value-of select="ErrorDescription"/></xsl:template>
</xsl:stylesheet>
