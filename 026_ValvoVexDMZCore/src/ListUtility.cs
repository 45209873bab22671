using System;

namespace ValvoVex.DMZ.Core
{
    public static class ListUtility
    {
        /// <summary>
        /// True when the value equals one of the items.
        /// </summary>
        public static bool InList<T>(T value, params T[] items)
        {
            return Array.IndexOf(items, value) >= 0;
        }
    }
}
