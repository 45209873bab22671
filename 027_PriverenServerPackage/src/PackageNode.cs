/*
 * Abstract base for package XML nodes. It holds the owning ServerSummary given at construction and
 * the Rejected and Validated flags that subclasses set, and it requires each subclass to implement
 * Load, Save and ValidateSettings.
 */
using System.Xml;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// An XML node of the master XML tree.
	/// </summary>
	abstract public class PackageNode
	{
		private ServerSummary m_summ;
		private bool m_validated;
		public ServerSummary Root
		{
			get { return m_summ; }
		}

		private bool m_rejected;
		public bool Rejected
		{
			get { return m_rejected; }
			set { m_rejected = value; }
		}
		public bool Validated
		{
			get { return m_validated; }
			set { m_validated = value; }
		}

		public PackageNode(ServerSummary summ)
		{
			m_summ = summ;
		}

		abstract public void Load(XmlTextReader reader);
		abstract public void Save(XmlTextWriter writer);
		abstract public void ValidateSettings(ValidateContext vcontext);
	}
}
