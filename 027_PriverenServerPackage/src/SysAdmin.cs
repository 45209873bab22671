/*
 * Holds one sysadmin's settings in two forms: raw attribute text read from or written to the
 * summary XML, and typed values (password format, must-change flag) used by callers. Load fills
 * only the text fields from a SysAdmin element's attributes. In phase One, ValidateSettings
 * converts between the forms: in backup mode from typed values to text, otherwise from text to
 * typed values. Save writes only the text fields, so in backup mode the typed settings reach the
 * output only after ValidateSettings has run.
 */
using System.Xml;
using System.Security.Cryptography;
using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// SysAdmin package
	/// </summary>
	public class SysAdmin : PackageNode
	{
		private string m_Login;
		private string m_FullName;
		private string m_Email;
		private string m_Password;
		/// <summary>
		/// Raw text of the PasswordFormat attribute; m_PwdFmt holds the typed form.
		/// </summary>
		private string m_PasswordFormat;
		/// <summary>
		/// Raw text of the ChangePassword attribute; m_PwdChg holds the typed form.
		/// </summary>
		private string m_ChangePassword;
		private string m_Notes;

		private PasswordFormat m_PwdFmt = PasswordFormat.PlainText;
		private bool m_PwdChg = false;

		/// <summary>
		/// Get/Set login
		/// </summary>
		public string Login { set { m_Login = value; } get { return m_Login;} }
		/// <summary>
		/// Get/Set name
		/// </summary>
		public string FullName { set { m_FullName = value; } get { return m_FullName; } }
		/// <summary>
		/// Get/Set email
		/// </summary>
		public string Email { set { m_Email = value; } get { return m_Email; } }
		/// <summary>
		/// Get/Set password
		/// </summary>
		public string Password { set { m_Password = value;} get {return m_Password; } }
		/// <summary>
		/// Get/Set format
		/// </summary>
		public PasswordFormat PasswordFormat { set { m_PwdFmt = value; } get { return m_PwdFmt; } }
		/// <summary>
		/// Get/Set must change
		/// </summary>
		public bool PasswordMustChange { set { m_PwdChg = value; } get { return m_PwdChg; } }
		/// <summary>
		/// Get/Set notes
		/// </summary>
		public string Notes { set { m_Notes = value; } get { return m_Notes; } }

		/// <summary>
		/// Constructor
		/// </summary>
		public SysAdmin(ServerSummary summ) : base(summ)
		{
		}

		/// <summary>
		/// Load this node only
		/// </summary>
		/// <param name="reader">The reader</param>
		public override void Load(XmlTextReader reader)
		{
			bool isEmpty = reader.IsEmptyElement;

			// Every attribute must be a known name, or loading stops with an exception; an element
			// with no attributes leaves all fields null.
			for (bool isLast = reader.MoveToFirstAttribute(); isLast; isLast = reader.MoveToNextAttribute())
			{
				switch (reader.Name)
				{
					case "Login":
						m_Login = reader.Value;
						break;
					case "FullName":
						m_FullName = reader.Value;
						break;
					case "Email":
						m_Email = reader.Value;
						break;
					case "Password":
						m_Password = reader.Value;
						break;
					case "PasswordFormat":
						m_PasswordFormat = reader.Value;
						break;
					case "ChangePassword":
						m_ChangePassword = reader.Value;
						break;
					case "Notes":
						m_Notes = reader.Value;
						break;
					default:
						throw new SimpleException("Invalid attribute for sysadmin: {0}", reader.Name);
				}
			}

			// A non-empty element may hold no child elements; text and other node kinds are
			// skipped until the closing SysAdmin tag ends the read.
			if (!isEmpty)
			{
				while (reader.Read())
				{
					switch (reader.NodeType)
					{
						case XmlNodeType.Element:
							throw new SimpleException("Invalid element: {0}", reader.Name);

						case XmlNodeType.EndElement:
							if (reader.Name == "SysAdmin")
								return;
							else
								throw new SimpleException("Invalid element end: {0}", reader.Name);
					}
				}
			}
		}

		/// <summary>
		/// Validate settings
		/// </summary>
		/// <param name="vcontext">Context</param>
		public override void ValidateSettings(ValidateContext vcontext)
		{
			if (vcontext.Phase == ValidatePhase.One)
			{
				if (m_Login == null || m_Login.Length == 0)
				{
					vcontext.Logger.Log("REJECTED: Missing login name for sysadmin");
					Rejected = true;
				}

				if (vcontext.Mode == ValidateMode.Backup)
				{
					// Empty strings become null so that Save leaves those attributes out.
					if (m_FullName != null && m_FullName.Length == 0)
						m_FullName = null;

					if (m_Email != null && m_Email.Length == 0)
						m_Email = null;

					// A PlainText format leaves m_PasswordFormat unchanged, and so does a false
					// must-change flag for m_ChangePassword.
					if (m_PwdFmt == PasswordFormat.SHA512Salted)
						m_PasswordFormat = "SHA512Salted";
					else if (m_PwdFmt == PasswordFormat.SHA256)
						m_PasswordFormat = "SHA256";

					if (m_PwdChg)
						m_ChangePassword = "True";
				}
				else
				{
					// If FullName is missing or empty, it takes the login: Login "ops" gives
					// FullName "ops".
					if (m_FullName == null || m_FullName.Length == 0)
						m_FullName = m_Login;

					// A missing or unrecognised format string falls back to PlainText.
					if (m_PasswordFormat == "SHA512Salted")
						m_PwdFmt = PasswordFormat.SHA512Salted;
					else if (m_PasswordFormat == "SHA256")
						m_PwdFmt = PasswordFormat.SHA256;
					else
						m_PwdFmt = PasswordFormat.PlainText;

					// Only the exact text "True" sets the flag, so "true" or "1" gives false.
					m_PwdChg = (m_ChangePassword == "True");
				}
			}

			// The optional callback runs after any conversion, so it sees the typed values already
			// filled in.
			if (vcontext.SysAdminValidator != null)
				vcontext.SysAdminValidator(vcontext, this);

			Validated = true;
		}

		/// <summary>
		/// Save this node only to the specified xml writer
		/// </summary>
		/// <param name="writer">The writer</param>
		public override void Save(XmlTextWriter writer)
		{
			writer.WriteStartElement("SysAdmin");

			writer.WriteAttributeString("Login", m_Login);
			if (m_FullName != null)
				writer.WriteAttributeString("FullName", m_FullName);

			if (m_Email != null)
				writer.WriteAttributeString("Email", m_Email);

			// Optional attributes are written only when not null.
			if (m_Password != null)
				writer.WriteAttributeString("Password", m_Password);

			if (m_PasswordFormat != null)
				writer.WriteAttributeString("PasswordFormat", m_PasswordFormat);

			if (m_ChangePassword != null)
				writer.WriteAttributeString("ChangePassword", m_ChangePassword);

			if (m_Notes != null)
				writer.WriteAttributeString("Notes", m_Notes);

			writer.WriteEndElement();
		}
	}
}
