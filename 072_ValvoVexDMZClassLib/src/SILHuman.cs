namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The browser interface of the site (human.aspx). Its transactions are written with the
    /// browser pages; the site's start-up scans this class's assembly for features.
    /// </summary>
    public partial class SILHuman
    {
    }
}
