/*
 * Base for PATCH input models, storing any JSON properties without a matching member and
 * HTML-cleaning their string values. Newtonsoft puts the extra properties into OverPostedData
 * while it deserializes. SanitizeContents then walks each stored token, and PropertiesToIgnore
 * returns that property's name.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.ClassLib;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ValvoVex.DMZ.WebApi.Models
{
    /// <summary>
    /// This class represents a Model that will be used in a PATCH request.
    /// </summary>
    public abstract class PatchModelBase: ISanitizable
    {
        /// <summary>
        /// Newtonsoft fills this with every incoming JSON property that matches no declared member,
        /// keyed by property name.
        /// </summary>
        [JsonExtensionData]
        public IDictionary<string, JToken> OverPostedData { get; set; } = new Dictionary<string, JToken>();

        #region ISanitizable
        public bool CanAutoSanitize()
        {
            return true;
        }

        public string[] PropertiesToIgnore()
        {
            return new string[] { "OverPostedData" };
        }

        public void SanitizeContents()
        {
            // Only the token values are changed; the dictionary's keys are left as they are, so
            // enumerating Keys stays valid.
            foreach (string fieldName in OverPostedData.Keys)
            {
                SanitizeJTokenStrings(OverPostedData[fieldName]);
            }
        }

        private static void SanitizeJTokenStrings(JToken value)
        {
            // Arrays, objects and properties with content are walked down to their leaves; empty
            // containers and null tokens fall through and are left untouched.
            if (value.HasValues)
            {
                foreach (JToken child in value.Children())
                {
                    SanitizeJTokenStrings(child);
                }
            }
            else if (value.Type == JTokenType.String)
            {
                JValue jVal = (JValue)value;
                // String leaves are replaced in place with the output of SILUtility.XHTMLClean; an
                // empty string is cleaned as well.
                jVal.Value = SILUtility.XHTMLClean(jVal.Value.ToString(), true);
            }
        }
        #endregion
    }
}
