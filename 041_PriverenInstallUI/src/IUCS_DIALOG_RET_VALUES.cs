namespace Priveren.InstallUI
{
    /// <summary>
    /// Results of the later IUCS_ShowDialog* methods: Next is the install script's NEXT (1) and
    /// BACK stands for the dialog's Cancel, the script's CANCEL (2), as the other dialogs return
    /// it; the dialogs' own Back (Ignore) goes back as INSTALLSHIELD_BACK (12).
    /// </summary>
    public enum IUCS_DIALOG_RET_VALUES
    {
        IUCS_DIALOG_NEXT = 1,
        IUCS_DIALOG_BACK = 2,
    }
}
