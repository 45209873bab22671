using System.Collections.Generic;

namespace ValvoVex.DMZ.XferStatusServer.Handlers
{
    /// <summary>
    /// Used to sort econn rows. A LastInteractiveTime of -1 means NULL and should sort as older than any other value
    /// </summary>
    class NullableLongComparer : IComparer<object>
    {
        /// <summary>
        /// Both arguments must be boxed longs; anything else throws InvalidCastException when cast.
        /// </summary>
        public int Compare(object xObj, object yObj)
        {
            long x = (long)xObj;
            long y = (long)yObj;

            bool xIsNull = (x == -1);  // a value of -1 means 'whatever this column is, it's NULL'
            bool yIsNull = (y == -1);

            if (xIsNull && yIsNull)
                return 0; // two nulls, considered equal

            // A NULL (-1) sorts before every real value in ascending order.
            if ((xIsNull))
                return -1;

            if ((yIsNull))
                return 1;

            return Comparer<long>.Default.Compare(x, y);
        }
    }
}
