/*
 * Abstract base for objects built from one XML element. A constructor hands the element to
 * initializeData, which calls the subclass's processDataNode and stores its result as
 * DataInitialized. The getSubnodeValueAs helpers read child values and fall back to fixed values
 * when data is missing or unparsable.
 */
using System;
using System.Globalization;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	public abstract class ValvoVexObjectInfo
	{
		protected bool m_datainitialized = false;

		internal ValvoVexObjectInfo()
		{
			m_datainitialized = false;
		}

		internal ValvoVexObjectInfo(XmlElement datanode)
			: this()
		{
			initializeData(datanode);
		}

		protected abstract bool processDataNode(XmlElement datanode);

		/// <summary>
		/// A null element skips parsing and leaves DataInitialized false.
		/// </summary>
		protected void initializeData(XmlElement datanode)
		{
			if (datanode != null)
			{
				m_datainitialized = this.processDataNode(datanode);
			}
		}

		/// <summary>
		/// Later names override earlier ones: with names A and B both non-empty, B's value is
		/// returned. The result is an empty string when no name gives a value.
		/// </summary>
		protected string getSubnodeValueAsString(XmlElement node, params string[] nodeNames)
		{
			string value = string.Empty;
			foreach (string nodeName in nodeNames)
			{
				string tryValue = Utils.XML.getChildNodeValue(node, nodeName);
				if (!string.IsNullOrEmpty(tryValue))
				{
					value = tryValue;
				}
			}
			return value;
		}

		protected int getSubnodeValueAsInt(XmlElement node, params string[] nodeNames)
		{
			int value;
			string s = getSubnodeValueAsString(node, nodeNames);
			// -1 stands for missing or unparsable, so a real -1 from the server cannot be told
			// apart from it.
			if (!int.TryParse(s, out value))
			{
				value = -1;
			}
			return value;
		}

		protected long getSubnodeValueAsLong(XmlElement node, params string[] nodeNames)
		{
			long value;
			string s = getSubnodeValueAsString(node, nodeNames);
			if (!long.TryParse(s, out value))
			{
				value = -1;
			}
			return value;
		}

		protected DateTime getSubnodeValueAsDateTime(XmlElement node, params string[] nodeNames)
		{
			DateTime value;
			string s = getSubnodeValueAsString(node, nodeNames);
			// Parsed with en-US rules, which put the month before the day; failures give tick 0,
			// which is DateTime.MinValue.
			if (!DateTime.TryParse(s, new CultureInfo("en-US"), DateTimeStyles.None, out value))
			{
				value = new DateTime(0);
			}
			return value;
		}

		public bool DataInitialized
		{
			get { return m_datainitialized; }
		}
	}
}
