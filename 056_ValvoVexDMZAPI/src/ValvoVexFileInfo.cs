/*
 * Read-only view of a file record: processDataNode copies child nodes of the data element into
 * fields, and the properties return them. Fields start at -1, empty strings or DateTime(0) and
 * keep those values until processDataNode assigns them.
 */
using System;
using System.IO;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	public class ValvoVexFileInfo : ValvoVexObjectInfo
	{
		private string m_ID = String.Empty;
		private string m_OrgID = String.Empty;
		private string m_FolderID = String.Empty;
		/// <summary>
		/// This stays -1 until processDataNode sets it; that method passes both FileSize and Size
		/// as node names to the lookup.
		/// </summary>
		private long m_FileSize = -1;
		private string m_OriginalFileType = String.Empty;
		private string m_CurrentFileType = String.Empty;
		private DateTime m_UploadStamp = new DateTime(0);
		private string m_UploadComment = String.Empty;
		private string m_UploadIP = String.Empty;
		private string m_UploadAgentBrand = String.Empty;
		private string m_UploadAgentVersion = String.Empty;
		private int m_UploadIntegrity = -1;
		private string m_UploadUsername = String.Empty;
		private string m_UploadUserRealname = String.Empty;
		private int m_DownloadCount = -1;
		private string m_OriginalFilename = String.Empty;
		private string m_Name = String.Empty;
		private string m_Path = String.Empty;

		internal ValvoVexFileInfo( XmlElement FileNode ) : base( FileNode )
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
		/// Returns the same field as OrgID, which is read from the InstID node.
		/// </summary>
		public string InstID
		{
			get { return m_OrgID; }
		}

		public string FolderID
		{
			get { return m_FolderID; }
		}

		public long FileSize
		{
			get { return m_FileSize; }
		}

		public string OriginalFileType
		{
			get { return m_OriginalFileType; }
		}

		public string CurrentFileType
		{
			get { return m_CurrentFileType; }
		}

		public DateTime UploadStamp
		{
			get { return m_UploadStamp; }
		}

		public string UploadComment
		{
			get { return m_UploadComment; }
		}

		public string UploadIP
		{
			get { return m_UploadIP; }
		}

		public string UploadAgentBrand
		{
			get { return m_UploadAgentBrand; }
		}

		public string UploadAgentVersion
		{
			get { return m_UploadAgentVersion; }
		}

		public int UploadIntegrity
		{
			get { return m_UploadIntegrity; }
		}

		public string UploadUsername
		{
			get { return m_UploadUsername; }
		}

		public string UploadUserRealname
		{
			get { return m_UploadUserRealname; }
		}

		public int DownloadCount
		{
			get { return m_DownloadCount; }
		}

		public string OriginalFilename
		{
			get { return m_OriginalFilename; }
		}

		public string Name
		{
			// Falls back to OriginalFilename whenever m_Name is null or empty, for example when
			// the Name node gave an empty string.
			get { return String.IsNullOrEmpty( m_Name ) ? m_OriginalFilename : m_Name; }
		}

		public string Path
		{
			get { return m_Path; }
		}

		protected override bool processDataNode( XmlElement datanode )
		{
			// Every field is assigned here, overwriting the constructor defaults.
			m_ID = this.getSubnodeValueAsString( datanode, "ID" );
			m_OrgID = this.getSubnodeValueAsString( datanode, "InstID" );
			m_FolderID = this.getSubnodeValueAsString( datanode, "FolderID" );
			m_FileSize = this.getSubnodeValueAsLong( datanode, "FileSize", "Size" );
			m_OriginalFileType = this.getSubnodeValueAsString( datanode, "OriginalFileTypeID" );
			m_CurrentFileType = this.getSubnodeValueAsString( datanode, "CurrentFileTypeID" );
			m_UploadStamp = this.getSubnodeValueAsDateTime( datanode, "UploadStamp" );
			m_UploadComment = this.getSubnodeValueAsString( datanode, "UploadComment" );
			m_UploadIP = this.getSubnodeValueAsString( datanode, "UploadIP" );
			m_UploadAgentBrand = this.getSubnodeValueAsString( datanode, "UploadAgentBrand" );
			m_UploadAgentVersion = this.getSubnodeValueAsString( datanode, "UploadAgentVersion" );
			// Both UploadIntegrity and Integrity are offered as node names here, as are
			// UploadUserRealname and UploadRealname below.
			m_UploadIntegrity = this.getSubnodeValueAsInt( datanode, "UploadIntegrity", "Integrity" );
			m_UploadUsername = this.getSubnodeValueAsString( datanode, "UploadUsername" );
			m_UploadUserRealname = this.getSubnodeValueAsString( datanode, "UploadUserRealname", "UploadRealname" );
			m_DownloadCount = this.getSubnodeValueAsInt( datanode, "DownloadCount" );
			m_OriginalFilename = this.getSubnodeValueAsString( datanode, "OriginalFilename" );
			m_Name = this.getSubnodeValueAsString( datanode, "Name" );
			// Path is read from the FilePath node, not a node called Path.
			m_Path = this.getSubnodeValueAsString( datanode, "FilePath" );

			return true;
		}
	}
}
