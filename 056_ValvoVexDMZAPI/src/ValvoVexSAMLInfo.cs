/*
 * Parses SAML settings from an XML element: the SP's entity ID with its assertion-consumer and
 * single-logout endpoints, and each IdP child with its name, entity ID and single-sign-on,
 * artifact-resolution and single-logout endpoints. processDataNode, run through the base
 * constructor, creates fresh lists and fills them through populateServiceList. The public
 * properties return read-only wrappers over those lists. The lists exist only after parsing, which
 * needs a non-null SAMLNode.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	public class ValvoVexSAMLInfo : ValvoVexObjectInfo
	{
		/// <summary>
		/// Stays null when the element has no SP child.
		/// </summary>
		private string sp_entityid;
		private List<SAMLServiceEndpoint> sp_assertionconsumerservices;
		private List<SAMLServiceEndpoint> sp_singlelogoutservices;
		private List<SAMLIdentityProvider> idps;

		public enum SAMLServiceBinding
		{
			HTTPPost = 1,
			HTTPRedirect = 2,
			HTTPArtifact = 3,
			SOAP = 4
		}

		/// <summary>
		/// The lists are created before the SP and IdP checks, so they are empty rather than null
		/// when those children are missing. It always returns true, and a parse error throws
		/// instead.
		/// </summary>
		protected override bool processDataNode(XmlElement datanode)
		{
			sp_assertionconsumerservices = new List<SAMLServiceEndpoint>();
			sp_singlelogoutservices = new List<SAMLServiceEndpoint>();
			idps = new List<SAMLIdentityProvider>();

			XmlElement spNode = Utils.XML.getChildNode(datanode, "SP");
			if (spNode != null)
			{
				sp_entityid = getSubnodeValueAsString(spNode, "EntityID");
				this.populateServiceList(Utils.XML.getChildNode(spNode, "AssertionConsumerServices"), sp_assertionconsumerservices);
				this.populateServiceList(Utils.XML.getChildNode(spNode, "SingleLogoutServices"), sp_singlelogoutservices);
			}

			XmlNodeList idpNodes = datanode.SelectNodes("IdP");
			foreach (XmlElement idpNode in idpNodes)
			{
				SAMLIdentityProvider idp = new SAMLIdentityProvider(
					getSubnodeValueAsString(idpNode, "EntityID"),
					getSubnodeValueAsString(idpNode, "Name"));
				// IdPs without a SAML child are still added, with all three endpoint lists empty.
				XmlElement samlNode = Utils.XML.getChildNode(idpNode, "SAML");
				if (samlNode != null)
				{
					this.populateServiceList(Utils.XML.getChildNode(samlNode, "SingleSignonServices"), idp.m_ssoservices);
					this.populateServiceList(Utils.XML.getChildNode(samlNode, "ArtifactResolutionServices"), idp.m_artresservices);
					this.populateServiceList(Utils.XML.getChildNode(samlNode, "SingleLogoutServices"), idp.m_sloservices);
				}
				idps.Add(idp);
			}

			return true;
		}

		/// <summary>
		/// A null container leaves the list unchanged. Each Endpoint's type attribute goes through
		/// case-sensitive Enum.Parse, which accepts names such as HTTPPost or numeric strings such
		/// as "1"; an empty or unknown name throws ArgumentException. The Uri child must hold an
		/// absolute URI, or the Uri constructor throws UriFormatException. Either exception ends
		/// the whole parse.
		/// </summary>
		private void populateServiceList(XmlElement ServiceContainerEle, List<SAMLServiceEndpoint> ServiceList)
		{
			if (ServiceContainerEle != null)
			{
				XmlNodeList nl = ServiceContainerEle.SelectNodes("Endpoint");
				foreach (XmlElement e in nl)
				{
					SAMLServiceEndpoint ep = new SAMLServiceEndpoint(
						(SAMLServiceBinding)Enum.Parse(typeof(SAMLServiceBinding), e.GetAttribute("type")),
						new Uri(getSubnodeValueAsString(e, "Uri")));
					ServiceList.Add(ep);
				}
			}
		}

		internal ValvoVexSAMLInfo(XmlElement SAMLNode)
			: base(SAMLNode)
		{ }

		public string SPEntityID
		{
			get { return sp_entityid; }
		}

		public IList<SAMLServiceEndpoint> SPAssertionConsumerServices
		{
			get { return sp_assertionconsumerservices.AsReadOnly(); }
		}

		public IList<SAMLServiceEndpoint> SPSingleLogoutServices
		{
			get { return sp_singlelogoutservices.AsReadOnly(); }
		}

		public IList<SAMLIdentityProvider> IdentityProviders
		{
			get { return idps.AsReadOnly(); }
		}

		public class SAMLServiceEndpoint
		{
			private SAMLServiceBinding m_binding;
			private Uri m_location;

			internal SAMLServiceEndpoint(SAMLServiceBinding Binding, Uri Location)
			{
				m_binding = Binding;
				m_location = Location;
			}

			public SAMLServiceBinding Binding
			{
				get { return m_binding; }
			}

			public Uri Location
			{
				get { return m_location; }
			}

			/// <summary>
			/// Two endpoints are equal when both their binding and their Uri are equal.
			/// </summary>
			public override bool Equals(object obj)
			{
				if ((obj == null) || (obj.GetType() != this.GetType()))
				{
					return false;
				}

				SAMLServiceEndpoint otherEP = (SAMLServiceEndpoint)obj;
				return (m_binding.Equals(otherEP.m_binding) && m_location.Equals(otherEP.m_location));
			}

			public override int GetHashCode()
			{
				return base.GetHashCode();
			}

			/// <summary>
			/// Produces the binding name, a colon and then the URI text, for example SOAP: followed
			/// by the location.
			/// </summary>
			public override string ToString()
			{
				return string.Format("{0}:{1}", m_binding.ToString(), m_location.ToString());
			}
		}

		public class SAMLIdentityProvider
		{
			private string m_entityid;
			private string m_name;
			/// <summary>
			/// These lists are internal so processDataNode can fill them directly; outside callers
			/// see only AsReadOnly wrappers.
			/// </summary>
			internal List<SAMLServiceEndpoint> m_ssoservices;
			internal List<SAMLServiceEndpoint> m_sloservices;
			internal List<SAMLServiceEndpoint> m_artresservices;

			internal SAMLIdentityProvider(string EntityID, string Name)
			{
				m_entityid = EntityID;
				m_name = Name;
				m_ssoservices = new List<SAMLServiceEndpoint>();
				m_sloservices = new List<SAMLServiceEndpoint>();
				m_artresservices = new List<SAMLServiceEndpoint>();
			}

			public string EntityID { get { return m_entityid; } }

			public string Name { get { return m_name; } }

			public IList<SAMLServiceEndpoint> SingleSignonServices { get { return m_ssoservices.AsReadOnly(); } }

			public IList<SAMLServiceEndpoint> SingleLogoutServices { get { return m_sloservices.AsReadOnly(); } }

			public IList<SAMLServiceEndpoint> ArtifactResolutionServices { get { return m_artresservices.AsReadOnly(); } }
		}
	}
}
