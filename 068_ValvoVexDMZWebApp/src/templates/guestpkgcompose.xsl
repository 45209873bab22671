<?xml version="1.0" encoding="utf-8"?>
<!-- guestaccess.aspx: the guest writes a package (an answer to the sender of its package). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <xsl:if test="Message"><p>Answer to: <xsl:value-of select="Message/Subject"/> from <xsl:value-of select="Message/FromRealName"/></p></xsl:if>
    <form method="post" action="{Target}">
      <input type="hidden" name="transaction" value="secmsgpost"/>
      <input type="hidden" name="Arg05" value="send"/>
      <input type="hidden" name="Arg06" value="{AccessCode}"/>
      <input type="hidden" name="Arg08" value="{PassThrough/Arg08}"/>
      <input type="hidden" name="Arg09" value="{PassThrough/Arg09}"/>
      <input type="hidden" name="Opt09" value="{TempPackageID}"/>
      <input type="hidden" name="csrftoken" value="{CsrfToken}"/>
      <p>Subject: <input type="text" name="Arg01" value="{PassThrough/Arg01}"/></p>
      <p><textarea name="Arg04"><xsl:value-of select="PassThrough/Arg04" disable-output-escaping="yes"/></textarea></p>
      <xsl:if test="ClassificationTypes/ClassificationType">
        <p>Classification: <select name="Opt04"><option value="0"></option>
          <xsl:for-each select="ClassificationTypes/ClassificationType"><option value="{ID}"><xsl:value-of select="Value"/></option></xsl:for-each>
        </select></p>
      </xsl:if>
      <ul><xsl:for-each select="Attachments/attachment"><li><xsl:value-of select="OriginalFilename"/></li></xsl:for-each></ul>
      <p><input type="submit" value="Send"/></p>
    </form>
  </xsl:template>
</xsl:stylesheet>
