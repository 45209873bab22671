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
		// Names other versions of the callers use. Export (typed fields written out as text for
		// Save) is WFT for users, folders and perms, Server for hosts, groups and LDAP, Backup for
		// sysadmins and Accounts in the export; the import into Transfer is WarnSkip.
		WFT = GenericExport,
		Server = GenericExport,
		Backup = GenericExport,
		Accounts = GenericExport,
		WarnSkip = DMZ,
	}

	public enum TopFolderType
	{
		Home,
		Shared,
		Distribution = Shared
	}

	public enum UserRole
	{
		TempUser,
		User,
		Admin,
		Anonymous,
		Temporary = TempUser,
		SysAdmin = Admin,
		Role_User = User,
		Role_Administrator = Admin,
		Role_Guest = Anonymous
	}

	#endregion
}
