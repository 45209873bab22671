using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	// The validator callbacks (void, taking File) are in ImportExportDefinitions.cs.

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
		Two,
		/// <summary>
		/// The main phase, where text and typed fields are converted: the first
		/// </summary>
		Main = One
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
