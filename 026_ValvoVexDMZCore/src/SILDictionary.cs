using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// A dictionary that answers the default value given at construction for a key it does not
    /// hold, instead of throwing.
    /// </summary>
    public class SILDictionary<TKey, TValue> : Dictionary<TKey, TValue>
    {
        private readonly TValue _defaultValue;

        public SILDictionary(TValue defaultValue)
        {
            _defaultValue = defaultValue;
        }

        /// <summary>
        /// Gets the value of the key, or the default value when the key is missing. Setting adds
        /// the key or replaces its value.
        /// </summary>
        public new TValue this[TKey key]
        {
            get { return TryGetValue(key, out TValue value) ? value : _defaultValue; }
            set { base[key] = value; }
        }

        public List<TKey> KeysToList()
        {
            return Keys.ToList();
        }

        public List<TValue> ValuesToList()
        {
            return Values.ToList();
        }
    }
}
