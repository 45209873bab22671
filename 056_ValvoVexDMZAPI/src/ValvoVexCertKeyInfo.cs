/*
 * Read-only view of a certificate or key record: processDataNode copies named child nodes of the
 * data element into fields, which the properties return unchanged.
 */
using System;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	public class ValvoVexCertKeyInfo : ValvoVexObjectInfo
	{
		/// <summary>
		/// Values are explicit, and the parse in processDataNode accepts either these names or
		/// numeric strings.
		/// </summary>
		public enum CertKeyType
		{
			Unknown = 0,
			User = 1,
			Org = 2,
			HoldingTank = 3
		}

		public enum CertKeyDataType
		{
			Unknown = 0,
			SslThumbprint = 1,
			SslCn = 2,
			SshFingerprint = 4,
			SslEntireCert = 5,
			SshEntireKey = 6
		}

		private string m_ID = String.Empty;
		private string m_InstID = String.Empty;
		private string m_OwnerUserID = String.Empty;
		private string m_OwnerUsername = String.Empty;
		private string m_OwnerRealName = String.Empty;
		private CertKeyType m_CertType;
		private CertKeyDataType m_DataType;
		private DateTime m_Timestamp = new DateTime( 0 );
		private string m_Data = String.Empty;

		internal ValvoVexCertKeyInfo( XmlElement CertKeyNode ) : base( CertKeyNode )
		{
		}

		public string ID
		{
			get { return m_ID; }
		}

		/// <summary>
		/// OrgID and InstID both return the value read from the InstID node.
		/// </summary>
		public string OrgID
		{
			get { return m_InstID; }
		}

		public string InstID
		{
			get { return m_InstID; }
		}

		public string OwnerUserID
		{
			get { return m_OwnerUserID; }
		}

		public string OwnerUsername
		{
			get { return m_OwnerUsername; }
		}

		public string OwnerRealName
		{
			get { return m_OwnerRealName; }
		}

		public CertKeyType Type
		{
			get { return m_CertType; }
		}

		public CertKeyDataType DataType
		{
			get { return m_DataType; }
		}

		public DateTime Timestamp
		{
			get { return m_Timestamp; }
		}

		public string Data
		{
			get { return m_Data; }
		}

		protected override bool processDataNode( XmlElement datanode )
		{
			// OwnerUserID comes from the Username node, while OwnerUsername comes from LoginName.
			m_ID = this.getSubnodeValueAsString( datanode, "ID" );
			m_InstID = this.getSubnodeValueAsString( datanode, "InstID" );
			m_OwnerUserID = this.getSubnodeValueAsString( datanode, "Username" );
			m_OwnerUsername = this.getSubnodeValueAsString( datanode, "LoginName" );
			m_OwnerRealName = this.getSubnodeValueAsString( datanode, "RealName" );
			m_Timestamp = this.getSubnodeValueAsDateTime( datanode, "Timestamp" );
			m_Data = this.getSubnodeValueAsString( datanode, "CertData" );
			// If a type string does not parse, Enum.TryParse leaves the field at 0, which is
			// Unknown; a numeric string outside the listed values is kept as that number.
			Enum.TryParse( this.getSubnodeValueAsString( datanode, "CertType" ), out m_CertType );
			Enum.TryParse( this.getSubnodeValueAsString( datanode, "DataType" ), out m_DataType );

			return true;
		}
	}
}
