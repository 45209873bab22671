namespace Priveren.WSFTP.Export.API
{
	#region ExternalAuthType

	public enum ExternalAuthType
	{
		ExtAuth_WS_FTP		= 0,
		ExtAuth_AD			= 1,
		ExtAuth_LDAP        = 2,
		ExtAuth_Windows		= 3,
		ExtAuth_ODBC		= 4,
		ExtAuth_IMail		= 5,
        /// <summary>
        /// Shares value 5 with ExtAuth_IMail, so the two compare equal.
        /// </summary>
        ExtAuth_Unknown     = 5,
        /// <summary>
        /// The server's own user database, as the runner names it.
        /// </summary>
        ExtAuth_None        = ExtAuth_WS_FTP
    }

	#endregion


	#region ExportStage

	/// <summary>
	/// Stages are listed in run order and take the values 0 to 5.
	/// </summary>
	public enum ExportStage
	{
		Start,
		StopServices,
		ReviewData,
		PackageData,
		StartServices,
		Complete
	}
	#endregion
}
