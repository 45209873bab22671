namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Coarse log levels of the site's pages, on the 10..60 scale of SILDebug.Log (lower is more important).</summary>
    public enum LogLevel
    {
        high = 20,
        mid = 40,
        NetFlow = 50,
        low = 60,
    }
}
