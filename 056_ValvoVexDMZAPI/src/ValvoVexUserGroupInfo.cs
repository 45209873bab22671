/*
 * Reads one user group's fields from its XML element. C# runs these field initializers before the
 * base constructor calls processDataNode, so the defaults are set first and then overwritten by
 * parsed values. Text fields stay empty and numeric fields stay -1 when a child is missing or not
 * a number.
 */
using System.Xml;

namespace ValvoVex.DMZ.API
{
	/// <summary>
	/// A class that holds information about a User Group.
	/// </summary>
	public class ValvoVexUserGroupInfo : ValvoVexObjectInfo
	{
		/// <summary>
		/// Always returns true, so DataInitialized is true whenever a non-null element was given.
		/// </summary>
		protected override bool processDataNode(XmlElement datanode)
		{
			m_ID = getSubnodeValueAsString(datanode, "ID");
			m_Name = getSubnodeValueAsString(datanode, "Name");
			m_InstID = getSubnodeValueAsString(datanode, "InstID");
			m_Description = getSubnodeValueAsString(datanode, "Description");
			// These four fields hold whatever integer the server sends, and -1 means the child was
			// absent or unparsable.
			m_AdminFolderAccess = getSubnodeValueAsInt(datanode, "AdminFolderAccess");
			m_AdminTempUserAccess = getSubnodeValueAsInt(datanode, "AdminTempUserAccess");
			m_AllowAttachments = getSubnodeValueAsInt(datanode, "AllowAttachments");
			m_CanCreateTempUsers = getSubnodeValueAsInt(datanode, "CanCreateTempUsers");
			// The two size limits are read as long, and the other numeric fields as int.
			m_MaxMaxAttchSize = getSubnodeValueAsLong(datanode, "MaxMaxAttchSize");
			m_MaxMemberQuota = getSubnodeValueAsLong(datanode, "MaxMemberQuota");
			m_TempUsersInAddrBookExpansion = getSubnodeValueAsInt(datanode, "TempUsersInAddrBookExpansion");
			m_DisplayProfileName = getSubnodeValueAsString(datanode, "DisplayProfileName");
			return true;
		}

		private string m_ID = "";
		private string m_Name = "";
		private string m_InstID = "";
		private string m_Description = "";
		private int m_AdminFolderAccess = -1;
		private int m_AdminTempUserAccess = -1;
		private int m_AllowAttachments = -1;
		private int m_CanCreateTempUsers = -1;
		private long m_MaxMaxAttchSize = -1;
		private long m_MaxMemberQuota = -1;
		private int m_TempUsersInAddrBookExpansion = -1;
		private string m_DisplayProfileName = "";

		internal ValvoVexUserGroupInfo(XmlElement GroupNode)
			: base(GroupNode)
		{
		}

		public string ID
		{
			get { return m_ID; }
		}
		public string Name
		{
			get { return m_Name; }
		}
		/// <summary>
		/// OrgID and InstID both return the value read from the InstID element.
		/// </summary>
		public string OrgID
		{
			get { return m_InstID; }
		}
		public string InstID
		{
			get { return m_InstID; }
		}
		public string Description
		{
			get { return m_Description; }
		}
		public int AdminFolderAccess
		{
			get { return m_AdminFolderAccess; }
		}
		public int AdminTempUserAccess
		{
			get { return m_AdminTempUserAccess; }
		}
		public int AllowAttachments
		{
			get { return m_AllowAttachments; }
		}
		public int CanCreateTempUsers
		{
			get { return m_CanCreateTempUsers; }
		}
		public long MaxMaxAttchSize
		{
			get { return m_MaxMaxAttchSize; }
		}
		public long MaxMemberQuota
		{
			get { return m_MaxMemberQuota; }
		}
		public int TempUsersInAddrBookExpansion
		{
			get { return m_TempUsersInAddrBookExpansion; }
		}
		public string DisplayProfileName
		{
			get { return m_DisplayProfileName; }
		}
	}
}
