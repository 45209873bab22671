using System.Xml;
using System.Net;
using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// Root node for a single rule packet
	/// </summary>
	public class AccessRule : PackageNode
	{
		/// <summary>
		/// Deny until Load or the setter says otherwise.
		/// </summary>
		private AccessKind m_kind = AccessKind.Deny;
		private string m_ip;

		/// <summary>
		/// Get/Set the disposition of this rule
		/// </summary>
		public AccessKind Kind
		{
			get { return m_kind; }
			set { m_kind = value; }
		}

		/// <summary>
		/// Get/Set ip address
		/// </summary>
		public string IP
		{
			get { return m_ip; }
			set { m_ip = value; }
		}

		/// <summary>
		/// Constructor
		/// </summary>
		public AccessRule(ServerSummary summ) : base(summ)
		{
		}

		/// <summary>
		/// Load the rule
		/// </summary>
		/// <param name="reader">Node reader</param>
		public override void Load(XmlTextReader reader)
		{
			// The element name carries the rule kind; LoadAccessList only passes Allow or Deny
			// here.
			if (reader.Name == "Allow")
				m_kind = AccessKind.Allow;
			else if (reader.Name == "Deny")
				m_kind = AccessKind.Deny;

			bool isEmpty = reader.IsEmptyElement;

			// Exactly one attribute, IP, is accepted; a rule with no attributes fails because the
			// reader's name is still the element name.
			reader.MoveToFirstAttribute();

			if (reader.Name == "IP")
				m_ip = reader.Value;
			else
				throw new SimpleException("Invalid attribute for access rule: {0}", reader.Name);

			if (reader.MoveToNextAttribute())
				throw new SimpleException("Invalid attribute for access rule: {0}", reader.Name);

			// Rules must be empty elements, since no end tag is consumed here.
			if (!isEmpty)
				throw new SimpleException("Invalid cotent for access rule: {0}", reader.Name);
		}

		/// <summary>
		/// Validate any settings
		/// </summary>
		/// <param name="vcontext">Validation context</param>
		public override void ValidateSettings(ValidateContext vcontext)
		{
			if (vcontext.Phase == ValidatePhase.One)
			{
				IPAddress addr = null;

				// Only checks that the text parses as an IPv4 or IPv6 address; the rule is marked
				// rejected and logged, not removed, and is still saved.
				if (!IPAddress.TryParse(m_ip, out addr))
				{
					vcontext.Logger.Log("REJECTED: Invalid IP address '{0}' for access list.", m_ip);
					Rejected = true;
				}
			}

			Validated = true;
		}

		/// <summary>
		/// Save this node only to the specified xml writer
		/// </summary>
		/// <param name="writer">The writer</param>
		public override void Save(XmlTextWriter writer)
		{
			if (m_kind == AccessKind.Allow)
				writer.WriteStartElement("Allow");
			else
				writer.WriteStartElement("Deny");

			writer.WriteAttributeString("IP", m_ip);

			writer.WriteEndElement();
		}
	}
}
