/*
 * Models a message that is either composed locally or parsed from a server XML element. The
 * four-argument constructor leaves the state at its default, Pending, so subject, body, options,
 * recipients and attachments can still change. The XML constructor runs the base initializeData,
 * whose processDataNode override fills the fields and sets the state to Sent; after that every
 * setter and add method does nothing. Recipients are keyed "TO:", "CC:" or "BCC:" plus a name,
 * with ":GROUP:" before a group identifier, so parsed and composed messages share one key format.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	/// <summary>
	/// A class that holds information about a ValvoVex Message.
	/// </summary>
	public class ValvoVexMessageInfo : ValvoVexObjectInfo
	{
		/// <summary>
		/// Values are real names or group names for parsed recipients, and empty strings for ones
		/// added while composing. The field stays null until a recipient is added or a head element
		/// is parsed.
		/// </summary>
		private Dictionary<string, string> m_Recipients;
		/// <summary>
		/// Keyed by file ID for parsed messages, or by local path or filename when composing;
		/// values are a ValvoVexFileInfo, a path string or a byte array.
		/// </summary>
		private Dictionary<string, object> m_Attachments;
		private MessageState m_State;
		private string m_currentusername = string.Empty;
		private string m_ID = string.Empty;
		private string m_ParentID = string.Empty;
		private DateTime m_SendStamp = new DateTime(0);
		private string m_From = string.Empty;
		private string m_FromRealname = string.Empty;
		private string m_RecipientsString = string.Empty;
		private string m_Subject = string.Empty;
		private string m_Body = string.Empty;
		private const int MAX_DOWNLOADS_MINVALUE = 1;
		private const int MAX_DOWNLOADS_MAXVALUE = 999;
		/// <summary>
		/// A value of -1 marks these four options as not set. Composed messages start NoReplyAll
		/// and DeliveryReceipts at 0, while parsed messages keep -1 for all four because
		/// processDataNode never reads them.
		/// </summary>
		private int m_NoReplyAll = -1;
		private int m_DelivRcpts = -1;
		private int m_MaxDownloads = -1;
		private int m_Expiration = -1;

		/// <summary>
		/// m_State is not assigned here, so it keeps the enum default Pending; a null or empty
		/// Recipient adds no recipient.
		/// </summary>
		internal ValvoVexMessageInfo(string MyUsername, string Recipient, string Subject, string Body)
		{
			m_currentusername = m_From = MyUsername;
			if (!string.IsNullOrEmpty(Recipient))
			{
				RecipientAddUser(Recipient);
			}
			m_Subject = Subject;
			m_Body = Body;
			m_NoReplyAll = 0;
			m_DelivRcpts = 0;
		}

		internal ValvoVexMessageInfo(string MyUsername, XmlElement MessageNode)
		{
			PopulateFromNode(MyUsername, MessageNode);
		}

		/// <summary>
		/// m_currentusername must be set before initializeData, because processDataNode compares it
		/// with the sender to decide whether BCC recipients are kept.
		/// </summary>
		internal void PopulateFromNode(string MyUsername, XmlElement datanode)
		{
			m_currentusername = MyUsername;
			this.initializeData(datanode);
		}

		/// <summary>
		/// Only "user" and "group" entries are recorded, and other types are skipped. Example: a cc
		/// node of type group with id 7 becomes key "CC:GROUP:7" holding the group name.
		/// Dictionary.Add throws ArgumentException if the same key appears twice.
		/// </summary>
		private void addRecipientFromNode(string recipType, XmlElement recipNode)
		{
			switch (Utils.XML.getChildNodeValue(recipNode, "type"))
			{
				case "user":
					string userID = Utils.XML.getChildNodeValue(recipNode, "username");
					string realName = Utils.XML.getChildNodeValue(recipNode, "realname");
					m_Recipients.Add(string.Format("{0}:{1}", recipType, userID), realName);
					break;
				case "group":
					string groupID = Utils.XML.getChildNodeValue(recipNode, "id");
					string groupName = Utils.XML.getChildNodeValue(recipNode, "name");
					m_Recipients.Add(string.Format("{0}:GROUP:{1}", recipType, groupID), groupName);
					break;
			}
		}

		protected override bool processDataNode(XmlElement datanode)
		{
			m_ID = getSubnodeValueAsString(datanode, "ID");
			m_SendStamp = getSubnodeValueAsDateTime(datanode, "TimeStamp");
			m_From = getSubnodeValueAsString(datanode, "From");
			m_FromRealname = getSubnodeValueAsString(datanode, "FromRealName");
			m_RecipientsString = getSubnodeValueAsString(datanode, "Recipients");
			m_Subject = getSubnodeValueAsString(datanode, "Subject");
			// A Parent/ID child wins over a flat ParentID child, and when neither gives a value
			// the parent ID becomes "0".
			XmlElement parentNode = Utils.XML.getChildNode(datanode, "Parent");
			if (parentNode != null)
			{
				m_ParentID = getSubnodeValueAsString(parentNode, "ID");
			}
			else
			{
				m_ParentID = getSubnodeValueAsString(datanode, "ParentID");
			}
			if (string.IsNullOrEmpty(m_ParentID))
			{
				m_ParentID = "0";
			}
			XmlElement msgXMLNode = Utils.XML.getChildNode(datanode, "MsgXML");
			if (msgXMLNode != null)
			{
				msgXMLNode = Utils.XML.getChildNode(msgXMLNode, "msg");
				if (msgXMLNode != null)
				{
					m_Body = getSubnodeValueAsString(msgXMLNode, "body");
					// Turns the body's ###-delimited placeholders into HTML line-break, italic,
					// bold and underline tags.
					if (!string.IsNullOrEmpty(m_Body))
					{
						m_Body = m_Body.Replace("###BR###", "<br/>");
						m_Body = m_Body.Replace("###i###", "<i>");
						m_Body = m_Body.Replace("###/i###", "</i>");
						m_Body = m_Body.Replace("###b###", "<b>");
						m_Body = m_Body.Replace("###/b###", "</b>");
						m_Body = m_Body.Replace("###u###", "<u>");
						m_Body = m_Body.Replace("###/u###", "</u>");
					}
					XmlElement headNode = Utils.XML.getChildNode(msgXMLNode, "head");
					if (headNode != null)
					{
						// Recipient and attachment collections are replaced only when a head
						// element exists; without one they keep whatever they held before, which
						// is null for a new object.
						m_Recipients = new Dictionary<string, string>();
						m_Attachments = new Dictionary<string, object>();

						XmlElement addressNode = Utils.XML.getChildNode(headNode, "address");
						if (addressNode != null)
						{
							XmlNodeList toNodes = addressNode.SelectNodes("to");
							foreach (XmlElement toNode in toNodes)
							{
								this.addRecipientFromNode("TO", toNode);
							}

							XmlNodeList ccNodes = addressNode.SelectNodes("cc");
							foreach (XmlElement ccNode in ccNodes)
							{
								this.addRecipientFromNode("CC", ccNode);
							}

							// BCC entries are read only when the sender equals the current
							// username, compared case-sensitively.
							if (m_From.Equals(m_currentusername))
							{
								XmlNodeList bccNodes = addressNode.SelectNodes("bcc");
								foreach (XmlElement bccNode in bccNodes)
								{
									this.addRecipientFromNode("BCC", bccNode);
								}
							}
						}

						XmlNodeList attachNodes = headNode.SelectNodes("attachment");
						foreach (XmlElement attachNode in attachNodes)
						{
							ValvoVexFileInfo fInfo = new ValvoVexFileInfo(attachNode);
							// Attachments whose node fails to parse are dropped; the rest are
							// keyed by file ID.
							if (fInfo.DataInitialized)
							{
								m_Attachments.Add(fInfo.ID, fInfo);
							}
						}
					}
				}
			}
			// Sent makes the message read-only, and returning true sets DataInitialized.
			m_State = MessageState.Sent;
			return true;
		}

		/// <summary>
		/// Works only while the message is Pending. The file must exist at call time and its path
		/// must not already be a key; the path is then stored as both key and value.
		/// </summary>
		public bool AttachmentAdd(string LocalPath)
		{
			if (m_State == MessageState.Pending)
			{
				if (m_Attachments == null)
					m_Attachments = new Dictionary<string, object>();
				if (System.IO.File.Exists(LocalPath) && !m_Attachments.ContainsKey(LocalPath))
				{
					m_Attachments.Add(LocalPath, LocalPath);
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Same rules as AttachmentAdd, but keyed by Filename with the byte array as the value.
		/// Both methods share one dictionary, so a Filename equal to an already added path is
		/// rejected.
		/// </summary>
		public bool AttachmentAddBuffer(byte[] Buffer, string Filename)
		{
			if (m_State == MessageState.Pending)
			{
				if (m_Attachments == null)
					m_Attachments = new Dictionary<string, object>();
				if (!m_Attachments.ContainsKey(Filename))
				{
					m_Attachments.Add(Filename, Buffer);
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// The duplicate check spans all three types, so a group already present as TO cannot be
		/// added again as CC. Type.ToString gives "TO", "CC" or "BCC", matching the prefixes used
		/// when parsing.
		/// </summary>
		public bool RecipientAddGroup(string GroupName, RecipientType Type)
		{
			if (m_State == MessageState.Pending)
			{
				if (m_Recipients == null)
				{
					m_Recipients = new Dictionary<string, string>();
				}
				if (!(m_Recipients.ContainsKey("TO:GROUP:" + GroupName) || m_Recipients.ContainsKey("CC:GROUP:" + GroupName) || m_Recipients.ContainsKey("BCC:GROUP:" + GroupName)))
				{
					m_Recipients.Add(Type.ToString() + ":GROUP:" + GroupName, string.Empty);
					return true;
				}
			}
			return false;
		}

		public bool RecipientAddGroup(string GroupName)
		{
			return RecipientAddGroup(GroupName, RecipientType.TO);
		}

		/// <summary>
		/// Example: RecipientAddUser("user1", RecipientType.CC) stores "CC:user1" with an empty
		/// value and returns true, and a later call adding "user1" as TO returns false. It also
		/// returns false once the message is Sent.
		/// </summary>
		public bool RecipientAddUser(string Username, RecipientType Type)
		{
			if (m_State == MessageState.Pending)
			{
				if (m_Recipients == null)
				{
					m_Recipients = new Dictionary<string, string>();
				}
				if (!(m_Recipients.ContainsKey("TO:" + Username) || m_Recipients.ContainsKey("CC:" + Username) || m_Recipients.ContainsKey("BCC:" + Username)))
				{
					m_Recipients.Add(Type.ToString() + ":" + Username, string.Empty);
					return true;
				}
			}
			return false;
		}

		public bool RecipientAddUser(string Username)
		{
			return RecipientAddUser(Username, RecipientType.TO);
		}

		/// <summary>
		/// Returns the live dictionary, or null if nothing was added or parsed.
		/// </summary>
		public Dictionary<string, object> Attachments
		{
			get { return m_Attachments; }
		}

		public string Body
		{
			get { return m_Body; }
			set { if (m_State == MessageState.Pending) m_Body = value; }
		}

		public int DeliveryReceipts
		{
			get { return m_DelivRcpts; }
			set { if (m_State == MessageState.Pending) m_DelivRcpts = value; }
		}

		public string From
		{
			get { return m_From; }
		}

		public string FromRealName
		{
			get { return m_FromRealname; }
		}

		public string ID
		{
			get { return m_ID; }
		}

		public int NoReplyAll
		{
			get { return m_NoReplyAll; }
			set { if (m_State == MessageState.Pending) m_NoReplyAll = value; }
		}

		public string ParentID
		{
			get { return m_ParentID; }
		}

		public Dictionary<string, string> Recipients
		{
			get { return m_Recipients; }
		}

		public string RecipientsString
		{
			get { return m_RecipientsString; }
		}

		public DateTime SendStamp
		{
			get { return m_SendStamp; }
		}

		public MessageState State
		{
			get { return m_State; }
		}

		public string Subject
		{
			get { return m_Subject; }
			set { if (m_State == MessageState.Pending) m_Subject = value; }
		}

		/// <summary>
		/// Values outside 1–999 are ignored, so the property stays -1 until a valid number is set;
		/// for example, assigning 0 changes nothing.
		/// </summary>
		public int MaxAttachDownloads
		{
			get { return m_MaxDownloads; }
			set { if ((m_State == MessageState.Pending) && (value >= MAX_DOWNLOADS_MINVALUE) && (value <= MAX_DOWNLOADS_MAXVALUE)) m_MaxDownloads = value; }
		}

		/// <summary>
		/// Accepts zero or any positive value and ignores negative values.
		/// </summary>
		public int ExpirationHours
		{
			get { return m_Expiration; }
			set { if ((m_State == MessageState.Pending) && (value > -1)) m_Expiration = value; }
		}

		public enum MessageState
		{
			Pending = 0,
			Sent = 1
		}

		public enum RecipientType
		{
			TO = 0,
			CC = 1,
			BCC = 2
		}
	}
}
