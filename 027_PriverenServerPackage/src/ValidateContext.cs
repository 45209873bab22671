using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	//This represents the function that will be called for sysadmin validation
	public delegate bool SysAdminValidatorCallbackType(ValidateContext vc, SysAdmin sa);

	//This represents the function that will be called for host validation
	public delegate bool HostValidatorCallbackType(ValidateContext vc, Host host);

	//This represents the function that will be called for user validation
	public delegate bool UserValidatorCallbackType(ValidateContext vc, User user);

	//This represents the function that will be called for group validation
	public delegate bool GroupValidatorCallbackType(ValidateContext vc, Group group);

	//This represents the function that will be called for top folder validation
	public delegate bool TopFolderValidatorCallbackType(ValidateContext vc, TopFolder tf);

	//This represents the function that will be called for subfolder validation
	public delegate bool SubFolderValidatorCallbackType(ValidateContext vc, SubFolder sf);

	//This represents the function that will be called for file validation
	public delegate bool FileValidatorCallbackType(ValidateContext vc, ServerFile file);

	/// <summary>
	/// Defines the phase of validation
	/// </summary>
	public enum ValidatePhase
	{
		/// <summary>
		/// First phase
		/// </summary>
		One,
		/// <summary>
		/// Second phase
		/// </summary>
		Two
	}

	/// <summary>
	/// This provides a content for validation site functions
	/// </summary>
	public class ValidateContext
	{
		/// <summary>
		/// The logger for this validation
		/// </summary>
		public IMiniLogger Logger;

		/// <summary>
		/// The validate mode (restore of backup)
		/// </summary>
		public ValidateMode Mode;
		/// <summary>
		/// If in phase2, this is the host
		/// </summary>
		public Host Host;
		/// <summary>
		/// The phase
		/// </summary>
		public ValidatePhase Phase;
		/// <summary>
		/// The call back function for sysadmin validation
		/// </summary>
		public SysAdminValidatorCallbackType SysAdminValidator;
		/// <summary>
		/// The call back function for host validation
		/// </summary>
		public HostValidatorCallbackType HostValidator;
		/// <summary>
		/// The call back function for user validation
		/// </summary>
		public UserValidatorCallbackType UserValidator;
		/// <summary>
		/// The call back function for group validation
		/// </summary>
		public GroupValidatorCallbackType GroupValidator;
		/// <summary>
		/// The call back function for top folder validation
		/// </summary>
		public TopFolderValidatorCallbackType TopFolderValidator;
		/// <summary>
		/// The call back function for subfolder validation
		/// </summary>
		public SubFolderValidatorCallbackType SubFolderValidator;
		/// <summary>
		/// The call back function for file validation
		/// </summary>
		public FileValidatorCallbackType FileValidator;

		/// <summary>
		/// The temp directory used for extraction
		/// </summary>
		public string ExpandPath;

		/// <summary>
		/// This should be set to true if the validator has determined
		/// that the installer cannot reasonably continue
		/// </summary>
		public bool BlockRun;
	}

}
