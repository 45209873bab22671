using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Owin
{
    public interface IReadableStringCollection : IEnumerable<KeyValuePair<string, string[]>>
    {
        string this[string key] { get; }
        string Get(string key);
        IList<string> GetValues(string key);
    }

    public interface IHeaderDictionary : IReadableStringCollection, IDictionary<string, string[]>
    {
        new string this[string key] { get; set; }
        void Append(string key, string value);
        void Set(string key, string value);
    }

    /// <summary>
    /// Header names to values over an OWIN header dictionary; Get joins repeated values with
    /// commas.
    /// </summary>
    public class HeaderDictionary : IHeaderDictionary
    {
        private readonly IDictionary<string, string[]> _store;

        public HeaderDictionary(IDictionary<string, string[]> store)
        {
            _store = store ?? throw new ArgumentNullException(nameof(store));
        }

        public string this[string key]
        {
            get => Get(key);
            set => Set(key, value);
        }

        string[] IDictionary<string, string[]>.this[string key]
        {
            get => _store[key];
            set => _store[key] = value;
        }

        public string Get(string key)
        {
            return _store.TryGetValue(key, out string[] values) && values != null ? string.Join(",", values) : null;
        }

        public IList<string> GetValues(string key)
        {
            return _store.TryGetValue(key, out string[] values) ? values : null;
        }

        public void Append(string key, string value)
        {
            _store[key] = _store.TryGetValue(key, out string[] values) ? values.Concat(new[] { value }).ToArray() : new[] { value };
        }

        public void Set(string key, string value)
        {
            if (value == null)
            {
                _store.Remove(key);
            }
            else
            {
                _store[key] = new[] { value };
            }
        }

        public ICollection<string> Keys => _store.Keys;
        public ICollection<string[]> Values => _store.Values;
        public int Count => _store.Count;
        public bool IsReadOnly => _store.IsReadOnly;
        public void Add(string key, string[] value) => _store.Add(key, value);
        public void Add(KeyValuePair<string, string[]> item) => _store.Add(item);
        public bool ContainsKey(string key) => _store.ContainsKey(key);
        public bool Remove(string key) => _store.Remove(key);
        public bool Remove(KeyValuePair<string, string[]> item) => _store.Remove(item);
        public bool TryGetValue(string key, out string[] value) => _store.TryGetValue(key, out value);
        public void Clear() => _store.Clear();
        public bool Contains(KeyValuePair<string, string[]> item) => _store.Contains(item);
        public void CopyTo(KeyValuePair<string, string[]>[] array, int arrayIndex) => _store.CopyTo(array, arrayIndex);
        public IEnumerator<KeyValuePair<string, string[]>> GetEnumerator() => _store.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public interface IFormCollection : IReadableStringCollection
    {
    }

    /// <summary>
    /// Names to values of a query string or a url-encoded form, in order of first appearance.
    /// </summary>
    public class ReadableStringCollection : IReadableStringCollection
    {
        private readonly IDictionary<string, string[]> _store;

        public ReadableStringCollection(IDictionary<string, string[]> store)
        {
            _store = store;
        }

        public string this[string key] => Get(key);

        public string Get(string key)
        {
            return _store.TryGetValue(key, out string[] values) ? string.Join(",", values) : null;
        }

        public IList<string> GetValues(string key)
        {
            return _store.TryGetValue(key, out string[] values) ? values : null;
        }

        public IEnumerator<KeyValuePair<string, string[]>> GetEnumerator() => _store.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal static ReadableStringCollection Parse(string text)
        {
            return new ReadableStringCollection(ParseValues(text));
        }

        internal static IDictionary<string, string[]> ParseValues(string text)
        {
            var lists = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
            var order = new List<string>();
            if (!string.IsNullOrEmpty(text))
            {
                if (text[0] == '?')
                {
                    text = text.Substring(1);
                }
                foreach (string pair in text.Split('&'))
                {
                    if (pair.Length == 0)
                    {
                        continue;
                    }
                    int eq = pair.IndexOf('=');
                    string name = Decode(eq >= 0 ? pair.Substring(0, eq) : pair);
                    string value = eq >= 0 ? Decode(pair.Substring(eq + 1)) : string.Empty;
                    if (!lists.TryGetValue(name, out List<string> values))
                    {
                        values = new List<string>();
                        lists.Add(name, values);
                        order.Add(name);
                    }
                    values.Add(value);
                }
            }

            var result = new OrderedStringDictionary();
            foreach (string name in order)
            {
                result.Add(name, lists[name].ToArray());
            }
            return result;
        }

        private static string Decode(string text)
        {
            return Uri.UnescapeDataString(text.Replace('+', ' '));
        }

        /// <summary>
        /// Keeps insertion order for enumeration (the first field of a form is read as "first").
        /// </summary>
        private class OrderedStringDictionary : Dictionary<string, string[]>, IDictionary<string, string[]>
        {
            private readonly List<string> _order = new List<string>();

            public OrderedStringDictionary()
                : base(StringComparer.OrdinalIgnoreCase)
            {
            }

            public new void Add(string key, string[] value)
            {
                base.Add(key, value);
                _order.Add(key);
            }

            IEnumerator<KeyValuePair<string, string[]>> IEnumerable<KeyValuePair<string, string[]>>.GetEnumerator()
            {
                return _order.Select(k => new KeyValuePair<string, string[]>(k, this[k])).GetEnumerator();
            }
        }
    }

    public class FormCollection : ReadableStringCollection, IFormCollection
    {
        public FormCollection(IDictionary<string, string[]> store)
            : base(store)
        {
        }
    }

    /// <summary>
    /// Request cookies parsed from the Cookie header(s).
    /// </summary>
    public class RequestCookieCollection : IEnumerable<KeyValuePair<string, string>>
    {
        private readonly Dictionary<string, string> _cookies = new Dictionary<string, string>(StringComparer.Ordinal);

        public RequestCookieCollection(IEnumerable<string> cookieHeaders)
        {
            if (cookieHeaders == null)
            {
                return;
            }
            foreach (string header in cookieHeaders)
            {
                foreach (string part in header.Split(';', ','))
                {
                    string item = part.Trim();
                    int eq = item.IndexOf('=');
                    if (eq <= 0)
                    {
                        continue;
                    }
                    string name = item.Substring(0, eq).Trim();
                    if (!_cookies.ContainsKey(name))
                    {
                        _cookies.Add(name, Uri.UnescapeDataString(item.Substring(eq + 1).Trim()));
                    }
                }
            }
        }

        public string this[string key] => _cookies.TryGetValue(key, out string value) ? value : null;

        public IEnumerator<KeyValuePair<string, string>> GetEnumerator() => _cookies.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
