/*
 * Keeps a file path and optional password as an XML package node. Load reads the Path and Password
 * attributes, and ValidateSettings resolves Path against the context's expand folder into
 * DataFile. It rejects the node when the path is missing, leaves that folder or names no existing
 * file, and Save writes the attributes back out.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	public class ServerX509Certificate : PackageNode
	{
		public ServerX509Certificate(ServerSummary summ)
			:base(summ)
		{
		}

		string m_Path;
		public string Path
		{
			get { return m_Path; }
			set { m_Path = value; }
		}

		string m_Password;
		public string Password
		{
			get { return m_Password; }
			set { m_Password = value; }
		}

		FileInfo m_File;
		public System.IO.FileInfo DataFile
		{
			get { return m_File; }
			set { m_File = value; }
		}


		/// <summary>
		/// Any attribute other than Path or Password throws, and a non-empty element must close
		/// with no child elements inside it.
		/// </summary>
		override public void Load(XmlTextReader reader)
		{
			bool fEmpty = reader.IsEmptyElement;

			for (bool fMore = reader.MoveToFirstAttribute(); fMore; fMore = reader.MoveToNextAttribute())
			{
				switch (reader.Name)
				{
					case "Path":
						m_Path = reader.Value;
						break;
					case "Password":
						m_Password = reader.Value;
						break;
					default:
						throw new SimpleException("Invalid attribute for file: {0}", reader.Name);
				}
			}
			// Skip to end element
			if (!fEmpty)
				while (reader.Read())
				{
					switch (reader.NodeType)
					{
						case XmlNodeType.Element:
							throw new SimpleException("Invalid element: {0}", reader.Name);
						case XmlNodeType.EndElement:
							if (reader.Name != "ServerX509Certificate")
								throw new SimpleException("Invalid element end: {0}", reader.Name);
							else
								return;
					}
				}
		}
		override public void ValidateSettings(ValidateContext vcontext)
		{
			if (m_Path == null || m_Path.Length == 0)
			{
				vcontext.Logger.Log("REJECTED: Missing path for file");
				this.Rejected = true;
			}
			try
			{
				// For relative paths, convert to full paths
				if (m_Path.StartsWith("/"))
					m_Path = m_Path.Substring(1);
				// For example, ExpandPath /pkg with Path /certs/a.pfx drops the leading slash and
				// resolves to /pkg/certs/a.pfx, while ../x.pfx resolves outside /pkg and ends in
				// the catch below.
				string fullPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(vcontext.ExpandPath, @m_Path));
				// The file must lie inside the expand folder
				if (!IsInsideFolder(vcontext.ExpandPath, fullPath))
					throw new ArgumentException("Path is outside the expand folder");
				m_File = new FileInfo(fullPath);
			}
			catch
			{
				vcontext.Logger.Log("REJECTED: Invalid file path or bad data: {0}", m_Path);
				this.Rejected = true;
			}
			// Check existence of file
			if (m_File != null && !m_File.Exists)
			{
				vcontext.Logger.Log("REJECTED: File '{0}' does not exist.", m_Path);
				this.Rejected = true;
			}
			// Validated is set whether or not the node was rejected.
			this.Validated = true;
		}
		/// <summary>
		/// The trailing separator keeps a sibling folder such as /pkg2 from matching root /pkg, and
		/// the prefix test ignores case.
		/// </summary>
		private static bool IsInsideFolder(string baseFolder, string fullPath)
		{
			string root = System.IO.Path.GetFullPath(string.IsNullOrEmpty(baseFolder) ? "." : baseFolder);
			if (!root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
				root += System.IO.Path.DirectorySeparatorChar;
			return fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase);
		}
		/// <summary>
		/// Password is written only when it is set, so a node loaded without one is saved without
		/// the attribute.
		/// </summary>
		override public void Save(XmlTextWriter writer)
		{
			writer.WriteStartElement("X509Certificate");
			writer.WriteAttributeString("Path", m_Path);
			if (m_Password != null)
			{
				writer.WriteAttributeString("Password", m_Password);
			}
			writer.WriteEndElement();
		}
	}
}
