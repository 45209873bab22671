using System;
using System.Collections.Generic;

namespace Priveren.Common.Util
{
    public class DataTypes
    {
        /// <summary>
        /// Give this method an array of strings and it will spit
        /// back a copy of the same array, with the first element
        /// missing.
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public static String[] TrimFirstElement(string[] values)
        {
            String[] trimmed = new string[values.Length-1];
            Array.Copy(values,1,trimmed,0,values.Length-1);
            return trimmed;
        }
    }

    public class IpsDictionary<TKey,TValue> : Dictionary<TKey,TValue>
    {
        public IpsDictionary(TValue defaultvalue) : base()
        {
            m_default = defaultvalue;
        }

        TValue m_default;

        public new TValue this[TKey key]
        {
            get {
                if (!ContainsKey(key))
                    return m_default;
                return base[key];
            }
            set {
                if (ContainsKey(key))
                    base[key] = value;
                else
                    base.Add (key, value);
            }
        }

        public List<TKey> KeysToList()
        {
            List<TKey> keys = new List<TKey>();
            foreach (TKey key in this.Keys)
                keys.Add(key);
            return keys;
        }

        public List<TValue> ValuesToList()
        {
            return new List<TValue>(this.Values);
        }
    }
}
