namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Results of loading the signed-on user (fillInfo): success is the task result code 40.</summary>
    public enum SILError
    {
        e_NoError = 40
    }
}
