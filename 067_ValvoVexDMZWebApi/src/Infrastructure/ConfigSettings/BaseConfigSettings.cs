/*
 * Typed reading of string settings from a name-value collection that subclasses assign, with a
 * caller-supplied fallback.
 */
using System.Collections.Specialized;
using System.ComponentModel;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ConfigSettings
{
    public class BaseConfigSettings
    {
        protected NameValueCollection Settings;

        /// <summary>
        /// Returns defaultValue when Settings is unset, the key is absent, the text cannot convert
        /// to T, or conversion throws; e.g. "abc" for an int setting gives the default.
        /// </summary>
        protected T GetValue<T>(string key, T defaultValue)
        {
            if (Settings == null)
                return defaultValue;

            var value = Settings.Get(key);
            if (value == null)
                return defaultValue;

            try
            {
                var converter = TypeDescriptor.GetConverter(typeof(T));
                if (converter.CanConvertFrom(typeof(string)) && converter.IsValid(value))
                    return (T)converter.ConvertFrom(value);
                return defaultValue;
            }
            catch
            {
                return defaultValue;
            }
        }
    }
}
