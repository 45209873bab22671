/*
 * Reads one human user account's fields from its XML element. processDataNode is run by the base
 * constructor after C#'s field initializers, so missing or unparsable children leave empty
 * strings, -1 or DateTime.MinValue. Several properties expose a field under a different name than
 * the XML element it came from, so check the element-to-property mapping in processDataNode rather
 * than guessing it from names.
 */
using System;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	/// <summary>
	/// A class that holds information about a Human User account.
	/// </summary>
	public class ValvoVexUserInfo : ValvoVexObjectInfo
	{
		/// <summary>
		/// Always returns true, so DataInitialized is true for any non-null element.
		/// </summary>
		protected override bool processDataNode(XmlElement datanode)
		{
			// The Username element feeds m_UserID, exposed as ID, while the LoginName element
			// feeds m_Username, exposed as Username.
			m_UserID = getSubnodeValueAsString(datanode, "Username");
			m_Username = getSubnodeValueAsString(datanode, "LoginName");
			m_InstID = getSubnodeValueAsString(datanode, "InstID");
			m_RealName = getSubnodeValueAsString(datanode, "RealName");
			m_Status = getSubnodeValueAsString(datanode, "Status");
			m_StatusNote = getSubnodeValueAsString(datanode, "StatusNote");
			m_Email = getSubnodeValueAsString(datanode, "Email");
			m_EmailFormat = getSubnodeValueAsInt(datanode, "EmailFormat");
			m_Notes = getSubnodeValueAsString(datanode, "Notes");
			// Both timestamps use the en-US parse in getSubnodeValueAsDateTime and become
			// DateTime.MinValue when absent or unreadable.
			m_LastLoginStamp = getSubnodeValueAsDateTime(datanode, "LastLoginStamp");
			m_PassChangeStamp = getSubnodeValueAsDateTime(datanode, "PasswordChangeStamp");
			m_Permission = getSubnodeValueAsInt(datanode, "Permission");
			// ReceivesNotification is exposed as Notification, MustChangePassword as
			// ForcePasswordChange, and LangUser below as Language.
			m_Notification = getSubnodeValueAsInt(datanode, "ReceivesNotification");
			m_MustChangePassword = getSubnodeValueAsInt(datanode, "MustChangePassword");
			// Quota is the only long field here; the other numeric fields are int, and all are -1
			// when absent.
			m_Quota = getSubnodeValueAsLong(datanode, "Quota");
			m_AuthMethod = getSubnodeValueAsInt(datanode, "AuthMethod");
			m_Language = getSubnodeValueAsString(datanode, "LangUser");
			m_ExpirationPolicyName = getSubnodeValueAsString(datanode, "ExpirationPolicyName");
			m_HomeFolderPath = getSubnodeValueAsString(datanode, "HomeFolderPath");
			m_DefaultFolderPath = getSubnodeValueAsString(datanode, "DefaultFolderPath");
			return true;
		}

		private string m_UserID = "";
		private string m_Username = "";
		private string m_InstID = "";
		private string m_RealName = "";
		private string m_Status = "";
		private string m_StatusNote = "";
		private string m_Email = "";
		private int m_EmailFormat = -1;
		private string m_Notes = "";
		/// <summary>
		/// DateTime(0) equals DateTime.MinValue and marks a missing or unparsable timestamp.
		/// </summary>
		private DateTime m_LastLoginStamp = new DateTime(0);
		private DateTime m_PassChangeStamp = new DateTime(0);
		private int m_Permission = -1;
		private int m_Notification = -1;
		private int m_MustChangePassword = -1;
		private long m_Quota = -1;
		private int m_AuthMethod = -1;
		private string m_Language = "";
		private string m_ExpirationPolicyName = "";
		private string m_HomeFolderPath = "";
		private string m_DefaultFolderPath = "";

		internal ValvoVexUserInfo(XmlElement UserNode)
			: base(UserNode)
		{
		}

		public string ID
		{
			get { return m_UserID; }
		}
		public string Username
		{
			get { return m_Username; }
		}
		/// <summary>
		/// OrgID and InstID both return the value of the InstID element.
		/// </summary>
		public string OrgID
		{
			get { return m_InstID; }
		}
		public string InstID
		{
			get { return m_InstID; }
		}
		public string RealName
		{
			get { return m_RealName; }
		}
		public string Status
		{
			get { return m_Status; }
		}
		public string StatusNote
		{
			get { return m_StatusNote; }
		}
		public string DefaultFolderPath
		{
			get { return m_DefaultFolderPath; }
		}
		public string Email
		{
			get { return m_Email; }
		}
		public int EmailFormat
		{
			get { return m_EmailFormat; }
		}
		public string HomeFolderPath
		{
			get { return m_HomeFolderPath; }
		}
		public string Notes
		{
			get { return m_Notes; }
		}
		public DateTime LastLoginStamp
		{
			get { return m_LastLoginStamp; }
		}
		public DateTime PasswordChangeStamp
		{
			get { return m_PassChangeStamp; }
		}
		public int Permission
		{
			get { return m_Permission; }
		}
		public int Notification
		{
			get { return m_Notification; }
		}
		public int ForcePasswordChange
		{
			get { return m_MustChangePassword; }
		}
		public long Quota
		{
			get { return m_Quota; }
		}
		public int AuthMethod
		{
			get { return m_AuthMethod; }
		}
		public string Language
		{
			get { return m_Language; }
		}
		public string ExpirationPolicyName
		{
			get { return m_ExpirationPolicyName; }
		}
	}
}
