using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Product facts the tasks report at start.</summary>
    public static class ServletUtilities
    {
        /// <summary>The version of the product.</summary>
        public static string ProductVersion => TechBase.TransferVersion;
    }
}
