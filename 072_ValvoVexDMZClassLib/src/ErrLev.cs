namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Result levels of the scheduled tasks (lower is worse), as WorseOf compares them.</summary>
    public enum ErrLev
    {
        eFatal = 10,
        eDBFailure = 10,
        eError = 20,
        eWarning = 30,
        eSuccess = 40,
    }
}
