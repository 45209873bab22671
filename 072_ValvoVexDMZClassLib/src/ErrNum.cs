namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Result of a page's work: no error is 0, as the pages' ErrorCode starts.</summary>
    public enum ErrNum
    {
        NoErr = 0,
    }
}
