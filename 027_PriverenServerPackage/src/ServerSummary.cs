using System;
using System.Collections.Generic;
using System.Xml;
using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// This should contain all known variables that can be backed up/ restored
	/// in the ServerX 11+ setup.
	/// </summary>
	public class ServerSummary : PackageNode
	{
		private Version m_schemaver = new Version(1, 0);
		private List<AccessRule> m_rules = new List<AccessRule>();
		private List<ServerX509Certificate> m_certs = new List<ServerX509Certificate>();
		private List<SysAdmin> m_admins = new List<SysAdmin>();
		private List<Host> m_hosts = new List<Host>();

		/// <summary>
		/// Constructor
		/// </summary>
		public ServerSummary() : base(null)
		{
		}

		/// <summary>
		/// Get the schema version for this summary
		/// </summary>
		public Version SchemaVersion
		{
			get { return m_schemaver; }
		}

		/// <summary>
		/// Get the collection of all access rules
		/// </summary>
		public List<AccessRule> AccessList
		{
			get { return m_rules; }
		}

		/// <summary>
		/// The collection of all supported certificates from ServerX
		/// </summary>
		public List<ServerX509Certificate> ServerCertificates
		{
			get { return m_certs; }
		}

		/// <summary>
		/// Get the collection of all sysadmins from the server and their host rules
		/// </summary>
		public List<SysAdmin> SysAdmins
		{
			get { return m_admins; }
		}

		/// <summary>
		/// Get the collection of all hosts
		/// </summary>
		public List<Host> Hosts
		{
			get { return m_hosts; }
		}

		/// <summary>
		/// Load the summary from this xml stream
		/// </summary>
		/// <param name="reader">The reader itself</param>
		public override void Load(XmlTextReader reader)
		{
			bool isEmpty = reader.IsEmptyElement;

			// The namespace must be the first attribute of the root, and the only one.
			reader.MoveToFirstAttribute();

			if (reader.Name != "xmlns")
				throw new SimpleException("Root element missing namespace (xmlns)");

			string ns = reader.Value;

			// The version is the text after the last slash of the namespace, e.g.
			// ".../server-data-summary/1.0" gives 1.0; a namespace without a version makes the
			// Version constructor throw.
			m_schemaver = new Version(ns.Substring(ns.LastIndexOf('/') + 1));

			if (m_schemaver < PackageConstants.MinPackage || m_schemaver > PackageConstants.MaxPackage)
				throw new SimpleException("ServerSummary.xml file is not a valid version, this utility requires a summary version between {0} and {1}.",
					PackageConstants.MinPackage.ToString(), PackageConstants.MaxPackage.ToString());

			if (reader.MoveToNextAttribute())
				throw new SimpleException("Invalid attribute for root: {0}", reader.Name);

			if (!isEmpty)
			{
				// Each child Load consumes its own end tag, so the next EndElement seen here must
				// be Server's.
				while (reader.Read())
				{
					switch (reader.NodeType)
					{
						case XmlNodeType.Element:
							if (reader.Name == "AccessList")
							{
								LoadAccessList(reader);
							}
							else if (reader.Name == "ServerX509Certificate")
							{
								// Certificates are read and validated but not written back by
								// Save, so they do not survive a load and save.
								ServerX509Certificate cert = new ServerX509Certificate(this);

								cert.Load(reader);

								m_certs.Add(cert);
							}
							else if (reader.Name == "SysAdmin")
							{
								SysAdmin sa = new SysAdmin(this);

								sa.Load(reader);

								m_admins.Add(sa);
							}
							else if (reader.Name == "Host")
							{
								Host h = new Host(this);

								h.Load(reader);

								m_hosts.Add(h);
							}
							else
							{
								throw new SimpleException("Invalid element: {0}", reader.Name);
							}

							break;

						case XmlNodeType.EndElement:
							if (reader.Name == "Server")
								return;
							else
								throw new SimpleException("Invalid end element: {0}", reader.Name);
					}
				}
			}
		}

		/// <summary>
		/// Create a new sysadmin and add it
		/// </summary>
		public SysAdmin AddSysAdmin()
		{
			SysAdmin sa = new SysAdmin(this);

			m_admins.Add(sa);

			return sa;
		}

		/// <summary>
		/// Create a new host and add it
		/// </summary>
		public Host AddHost()
		{
			Host h = new Host(this);

			m_hosts.Add(h);

			return h;
		}

		/// <summary>
		/// Create a new rule and add it
		/// </summary>
		public AccessRule AddAccessRule()
		{
			AccessRule rule = new AccessRule(this);

			m_rules.Add(rule);

			return rule;
		}

		/// <summary>
		/// Load the access list
		/// </summary>
		/// <param name="reader">Readr</param>
		private void LoadAccessList(XmlTextReader reader)
		{
			// An empty AccessList element has no end tag, so reading on would consume the siblings
			// that follow.
			if (!reader.IsEmptyElement)
			{
				while (reader.Read())
				{
					switch (reader.NodeType)
					{
						case XmlNodeType.Element:
							if (reader.Name == "Allow" || reader.Name == "Deny")
							{
								AccessRule rule = new AccessRule(this);

								rule.Load(reader);

								m_rules.Add(rule);
							}
							else
							{
								throw new SimpleException("Invalid element: {0}", reader.Name);
							}

							break;

						case XmlNodeType.EndElement:
							if (reader.Name == "AccessList")
								return;
							else
								throw new SimpleException("Invalid end element: {0}", reader.Name);
					}
				}
			}
		}

		/// <summary>
		/// Validate the settings for this summary
		/// </summary>
		/// <param name="vcontext">Validation content</param>
		public override void ValidateSettings(ValidateContext vcontext)
		{
			// Phase one checks every node of every kind; phase two revisits hosts only, after all
			// admins and rules have had their first pass.
			vcontext.Phase = ValidatePhase.One;

			foreach (AccessRule ar in m_rules)
				ar.ValidateSettings(vcontext);

			foreach (ServerX509Certificate x509 in m_certs)
				x509.ValidateSettings(vcontext);

			foreach (SysAdmin sa in m_admins)
				sa.ValidateSettings(vcontext);

			foreach (Host host in m_hosts)
				host.ValidateSettings(vcontext);

			vcontext.Phase = ValidatePhase.Two;

			foreach (Host host in m_hosts)
				host.ValidateSettings(vcontext);

			Validated = true;
		}

		/// <summary>
		/// Save this node only to the specified xml writer
		/// </summary>
		/// <param name="writer">The writer</param>
		public override void Save(XmlTextWriter writer)
		{
			// The namespace ends in the schema version, which Load parses; keep it within
			// MinPackage and MaxPackage.
			writer.WriteStartElement("Server", "http://xmlns.summary.example/server-data-summary/1.0");

			// An empty rule list writes no AccessList element at all.
			if (m_rules.Count > 0)
			{
				writer.WriteStartElement("AccessList");

				foreach (AccessRule rule in m_rules)
					rule.Save(writer);

				writer.WriteEndElement();
			}

			foreach (SysAdmin sa in m_admins)
				sa.Save(writer);

			foreach (Host h in m_hosts)
				h.Save(writer);

			writer.WriteEndElement();
		}
	}
}
