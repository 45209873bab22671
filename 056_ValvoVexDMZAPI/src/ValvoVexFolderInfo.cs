/*
 * Read-only view of a folder record. processDataNode copies child nodes of the data element into
 * fields, normalizes ParentInheritRights to 0 or 1 and builds a permission string from
 * single-letter flag nodes. The properties return the fields, several of them under names that
 * differ from their XML nodes.
 */
using System;
using System.IO;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	public class ValvoVexFolderInfo : ValvoVexObjectInfo
	{
		private string m_ID = String.Empty;
		private string m_OrgID = String.Empty;
		private string m_Name = String.Empty;
		private string m_Path = String.Empty;
		private string m_Owner = String.Empty;
		private string m_ParentID = String.Empty;
		private string m_Description = String.Empty;
		/// <summary>
		/// Numeric settings start at -1 and stay there until processDataNode assigns them.
		/// </summary>
		private int m_SystemType = -1;
		private int m_FolderType = -1;
		private int m_CleanType = -1;
		private int m_CleanTime = -1;
		private int m_SubfolderCleanTime = -1;
		private int m_SenderReminderType = -1;
		private int m_SenderReminderTime = -1;
		private int m_RecipientReminderType = -1;
		private int m_RecipientReminderTime = -1;
		private int m_PostUploadNotificationType = -1;
		private int m_ResponseType = -1;
		private string m_ResponseText = String.Empty;
		private int m_ResponseTime = -1;
		private int m_NewTime = -1;
		private int m_EnforceUniqueFilenames = -1;
		private int m_AllowFileOverwrite = -1;
		private int m_ParentInheritRights = -1;
		private long m_Quota = -1;
		/// <summary>
		/// Holds letters built in processDataNode from flag nodes, and is exposed as Permission.
		/// </summary>
		private string m_Permissions = String.Empty;
		private int m_FileMaskRule = -1;
		private string m_FileMasks = String.Empty;

		internal ValvoVexFolderInfo( XmlElement FolderNode ) : base( FolderNode )
		{
		}

		public string ID
		{
			get { return m_ID; }
		}

		public string OrgID
		{
			get { return m_OrgID; }
		}

		/// <summary>
		/// Returns the same field as OrgID.
		/// </summary>
		public string InstID
		{
			get { return m_OrgID; }
		}

		public string Name
		{
			get { return m_Name; }
		}

		public string Path
		{
			get { return m_Path; }
		}

		public string Owner
		{
			get { return m_Owner; }
		}

		public string ParentID
		{
			get { return m_ParentID; }
		}

		public string Description
		{
			get { return m_Description; }
		}

		public int SystemType
		{
			get { return m_SystemType; }
		}

		public int FolderType
		{
			get { return m_FolderType; }
		}

		public int CleanType
		{
			get { return m_CleanType; }
		}

		public int CleanTime
		{
			get { return m_CleanTime; }
		}

		public int SubfolderCleanTime
		{
			get { return m_SubfolderCleanTime; }
		}

		/// <summary>
		/// The Note properties expose the reminder and notification fields: NoteUpConfirm returns
		/// SenderReminder, NoteNewFile returns RecipientReminder, and NoteDelRcpType returns
		/// PostUploadNotificationType.
		/// </summary>
		public int NoteUpConfirmType
		{
			get { return m_SenderReminderType; }
		}

		public int NoteUpConfirmTime
		{
			get { return m_SenderReminderTime; }
		}

		public int NoteNewFileType
		{
			get { return m_RecipientReminderType; }
		}

		public int NoteNewFileTime
		{
			get { return m_RecipientReminderTime; }
		}

		public int NoteDelRcpType
		{
			get { return m_PostUploadNotificationType; }
		}

		public int ResponseType
		{
			get { return m_ResponseType; }
		}

		public string ResponseText
		{
			get { return m_ResponseText; }
		}

		public int ResponseTime
		{
			get { return m_ResponseTime; }
		}

		public int NewTime
		{
			get { return m_NewTime; }
		}

		public int EnforceUniqueFilenames
		{
			get { return m_EnforceUniqueFilenames; }
		}

		public int AllowFileOverwrite
		{
			get { return m_AllowFileOverwrite; }
		}

		public int ParentInheritRights
		{
			get { return m_ParentInheritRights; }
		}

		public long Quota
		{
			get { return m_Quota; }
		}

		public string Permission
		{
			get { return m_Permissions; }
		}

		public int FileMaskRule
		{
			get { return m_FileMaskRule; }
		}

		public string FileMasks
		{
			get { return m_FileMasks; }
		}

		protected override bool processDataNode( XmlElement datanode )
		{
			m_ID = this.getSubnodeValueAsString( datanode, "ID" );
			m_OrgID = this.getSubnodeValueAsString( datanode, "InstID" );
			m_Name = this.getSubnodeValueAsString( datanode, "Name" );
			// Path is read from the FolderPath node.
			m_Path = this.getSubnodeValueAsString( datanode, "FolderPath" );
			m_Owner = this.getSubnodeValueAsString( datanode, "Owner" );
			m_ParentID = this.getSubnodeValueAsString( datanode, "ParentID" );
			m_Description = this.getSubnodeValueAsString( datanode, "Description" );
			// These settings are read as plain ints, with no range check made here.
			m_SystemType = this.getSubnodeValueAsInt( datanode, "SystemType" );
			m_FolderType = this.getSubnodeValueAsInt( datanode, "FolderType" );
			m_CleanType = this.getSubnodeValueAsInt( datanode, "CleanType" );
			m_CleanTime = this.getSubnodeValueAsInt( datanode, "CleanTime" );
			m_SubfolderCleanTime = this.getSubnodeValueAsInt( datanode, "SubfolderCleanTime" );
			m_SenderReminderType = this.getSubnodeValueAsInt( datanode, "SenderReminderType" );
			m_SenderReminderTime = this.getSubnodeValueAsInt( datanode, "SenderReminderTime" );
			m_RecipientReminderType = this.getSubnodeValueAsInt( datanode, "RecipientReminderType" );
			m_RecipientReminderTime = this.getSubnodeValueAsInt( datanode, "RecipientReminderTime" );
			m_PostUploadNotificationType = this.getSubnodeValueAsInt( datanode, "PostUploadNotificationType" );
			m_ResponseType = this.getSubnodeValueAsInt( datanode, "ResponseType" );
			m_ResponseText = this.getSubnodeValueAsString( datanode, "ResponseText" );
			m_ResponseTime = this.getSubnodeValueAsInt( datanode, "ResponseTime" );
			m_NewTime = this.getSubnodeValueAsInt( datanode, "NewTime" );
			m_EnforceUniqueFilenames = this.getSubnodeValueAsInt( datanode, "EnforceUniqueFilenames" );
			m_AllowFileOverwrite = this.getSubnodeValueAsInt( datanode, "AllowFileOverwrite" );
			// Any value other than 0 becomes 1, so 5 reads as 1 and 0 stays 0.
			m_ParentInheritRights = ( this.getSubnodeValueAsInt( datanode, "ParentInheritRights" ) == 0 ) ? 0 : 1;
			// Quota is the only numeric setting read as a long.
			m_Quota = this.getSubnodeValueAsLong( datanode, "Quota" );
			m_FileMaskRule = this.getSubnodeValueAsInt( datanode, "FileMaskRule" );
			m_FileMasks = this.getSubnodeValueAsString( datanode, "FileMasks" );
			// The string is reset before appending, so a second call does not add letters to an
			// old value.
			m_Permissions = String.Empty;
			if ( this.getSubnodeValueAsString( datanode, "Z" ).Equals( "1" ) )
				m_Permissions += "A";
			if ( this.getSubnodeValueAsString( datanode, "E" ).Equals( "1" ) )
				m_Permissions += "E";
			if ( this.getSubnodeValueAsString( datanode, "D" ).Equals( "1" ) )
				m_Permissions += "D";
			if ( this.getSubnodeValueAsString( datanode, "L" ).Equals( "1" ) )
				m_Permissions += "L";
			if ( this.getSubnodeValueAsString( datanode, "I" ).Equals( "1" ) )
				m_Permissions += "N";
			if ( this.getSubnodeValueAsString( datanode, "R" ).Equals( "1" ) )
				m_Permissions += "R";
			if ( this.getSubnodeValueAsString( datanode, "W" ).Equals( "1" ) )
				m_Permissions += "W";

			return true;
		}
	}
}
