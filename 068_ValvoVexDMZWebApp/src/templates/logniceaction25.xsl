<?xml version="1.0" encoding="utf-8"?>
<!-- 030 ReportBase: the readable name of a log action (root/Action, as the log table holds it); an action not named here reads as its code. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:template match="/root">
    <xsl:choose>
      <xsl:when test="Action = 'file_upload'">Upload</xsl:when>
      <xsl:when test="Action = 'file_download'">Download</xsl:when>
      <xsl:when test="Action = 'file_delete'">Delete File</xsl:when>
      <xsl:when test="Action = 'file_dlhashchk'">Download Hash Check</xsl:when>
      <xsl:when test="Action = 'file_sentemail'">Send File Email Notification</xsl:when>
      <xsl:when test="Action = 'file_view'">View File</xsl:when>
      <xsl:when test="Action = 'file_webpost'">Submit Web Post</xsl:when>
      <xsl:when test="Action = 'file_tokenstore'">Store File Token</xsl:when>
      <xsl:when test="Action = 'folder_delete'">Delete Folder</xsl:when>
      <xsl:when test="Action = 'msg_post'">Post</xsl:when>
      <xsl:when test="Action = 'msg_xcscannames'">Update Package Content Scanning Names</xsl:when>
      <xsl:when test="Action = 'msg_xcscantreat'">Update Package Content Scanning Treatments</xsl:when>
      <xsl:when test="Action = 'inst_iplock'">Change IP Lockout</xsl:when>
      <xsl:when test="Action = 'org_normal'">Change Organization</xsl:when>
      <xsl:when test="Action = 'org_createkey'">Create Organization Key</xsl:when>
      <xsl:when test="Action = 'org_xcscanign'">Update Content Scanning Ignore</xsl:when>
      <xsl:when test="Action = 'org_xcscannames'">Update Content Scanning Names</xsl:when>
      <xsl:when test="Action = 'org_xcscannmall'">Update Content Scanning Names for All Organizations</xsl:when>
      <xsl:when test="Action = 'org_xcscanspec'">Update Content Scanning Specification</xsl:when>
      <xsl:when test="Action = 'org_xcscantmout'">Update Content Scanning Timeout</xsl:when>
      <xsl:when test="Action = 'org_xcscantreat'">Update Content Scanning Treatments</xsl:when>
      <xsl:when test="Action = 'org_krestimstart'">Begin Encryption Key Rotation Estimate</xsl:when>
      <xsl:when test="Action = 'org_krestimend'">Complete Encryption Key Rotation Estimate</xsl:when>
      <xsl:when test="Action = 'org_krsetenckey'">Set New Encryption Key</xsl:when>
      <xsl:when test="Action = 'org_krbeginrot'">Begin Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'org_krpauserot'">Pause Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'org_krresumerot'">Resume Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'org_krschedstop'">Scheduled Pause of Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'org_krschedstart'">Scheduled Resume of Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'org_krsetsched'">Schedule Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'org_krendrot'">Complete Encryption Key Rotation</xsl:when>
      <xsl:when test="Action = 'sec_signon'">Sign On</xsl:when>
      <xsl:when test="Action = 'sec_signoff'">Sign Off</xsl:when>
      <xsl:when test="Action = 'sec_sslcertauth'">Client Certificate Sign On</xsl:when>
      <xsl:when test="Action = 'sec_guestpkgauth'">Guest Package Authentication</xsl:when>
      <xsl:when test="Action = 'sec_checklog'">Tamper Check</xsl:when>
      <xsl:when test="Action = 'debug_download'">View Debug Log</xsl:when>
      <xsl:when test="Action = 'user_addcert'">Add User Certificate</xsl:when>
      <xsl:when test="Action = 'user_addmfatrust'">Add MFA Trusted Device</xsl:when>
      <xsl:when test="Action = 'user_xsecurity'">Change User Security Status</xsl:when>
      <xsl:when test="Action = 'user_emailnote'">Send User Email Notification</xsl:when>
      <xsl:when test="Action = 'user_suspended'">Suspend User</xsl:when>
      <xsl:when test="Action = 'user_delete'">Delete User</xsl:when>
      <xsl:otherwise><xsl:value-of select="Action"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
