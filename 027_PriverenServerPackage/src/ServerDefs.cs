using System.Security.Cryptography;

namespace Priveren.ServerPackage
{
	#region Import/Export - Kept in sync with ManagementConsole\Definitions.cs

	/// <summary>
	/// Member order and names must match the console's definitions, since both sides share these
	/// values.
	/// </summary>
	public enum ValidateMode
	{
		GenericExport,
		GenericImport,
		WS_FTP,
		Brolga,
		DMZ,
	}
	public enum ValidatePhase
	{
		One,
		Two,
	}

	public enum TopFolderType
	{
		Home,
		Shared
	}

	public enum UserRole
	{
		TempUser,
		User,
		Admin
	}

	public enum LDAPServerType
	{
		ActiveDirectory,
		OpenLDAP,
	}

	#endregion
}
