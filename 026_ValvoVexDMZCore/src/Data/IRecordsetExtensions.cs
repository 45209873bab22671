/*
 * Extension methods that read the current row of an IRecordset as strings, dictionaries or XML.
 * Null and DBNull values become a default string through AsNonNull or a formatter built by
 * DefaultValueFormatter. GetNonNull, GetValue and GetRowAsDictionary read only the current row.
 * ToXmlString moves forward through the remaining rows until EOF.
 */
using System;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;

namespace ValvoVex.DMZ.Core.Data
{ 
    public static class IRecordsetExtensions
    {
        /// <summary>
        /// the sql will return DBNull when there is no data; 
        /// return the specified defaultValue instead./// </summary>
        public static string GetNonNull(this IRecordset recordset, string fieldName, string defaultValue = "")
        {
            if (recordset?.Fields == null || !recordset.Fields.HasField(fieldName))
            {
                return defaultValue;
            }

            // A field that exists but holds null or DBNull also yields defaultValue.
            return AsNonNull(recordset.Fields[fieldName]?.Value, defaultValue);
        }

        /// <summary>
        /// retrieves the value of the first (or specified) field
        /// </summary>
        public static string GetValue(this IRecordset recordset, string fieldName = "")
        {
            // Unlike GetNonNull, this method does not check for a null recordset or a missing
            // field.
            if (recordset.EOF)
            {
                return string.Empty;
            }

            return AsNonNull(string.IsNullOrEmpty(fieldName) ? recordset.Fields.First().Value : recordset.Fields[fieldName].Value);
        }

        /// <summary>
        /// Return the Current recordset row as dictionary
        /// </summary>
        public static SILDictionary<string, string> GetRowAsDictionary(this IRecordset recordset, Func<object, string> valueFormatter)
        {
            // Reads only the current row and does not move the cursor; a null or exhausted
            // recordset gives null rather than an empty dictionary.
            if (recordset is null || recordset.EOF)
            {
                return null;
            }

            SILDictionary<string, string> d = new SILDictionary<string, string>(string.Empty);
            foreach (DataField field in recordset.Fields)
            {
                d.Add(field.Name, valueFormatter(field.Value));
            }

            return d;
        }

        /// <summary>
        /// Return the Current recordset row as dictionary 
        /// By default nulls will be replaced with Empty strings
        /// </summary>
        public static SILDictionary<string, string> GetRowAsDictionary(this IRecordset recordset, bool fixNulls = true)
        {
            // With fixNulls false, null and DBNull values are stored as null instead of as empty
            // strings.
            return recordset.GetRowAsDictionary(DefaultValueFormatter(fixNulls));
        }

        /// <summary>
        /// Return recordset optionally as rows in xml format
        /// </summary>
        public static string ToXmlString(this IRecordset recordset, string rowTagName, Func<object, string> valueFormatter = null)
        {
            StringBuilder sb = new StringBuilder();
            valueFormatter = valueFormatter ?? DefaultValueFormatter();

            int rowCount = 0;
            while (!recordset.EOF)
            {
                rowCount += 1;
                sb.Append("<" + rowTagName + ">");
                foreach (DataField field in recordset.Fields)
                {
                    string fieldVal = valueFormatter(field.Value).XHTMLClean();
                    // Empty values become self-closing tags such as <Name/>; other values are
                    // formatted and cleaned a second time for the element body.
                    sb.Append(string.IsNullOrEmpty(fieldVal)
                        ? "<" + field.Name + "/>"
                        : "<" + field.Name + ">" + valueFormatter(field.Value).XHTMLClean() + "</" + field.Name + ">");
                }

                sb.Append("</" + rowTagName + ">");
                recordset.MoveNext();
            }

            // Appends a count element after the rows, e.g. rowTagName "Row" with two rows ends
            // with <RowRowCount>2</RowRowCount>.
            sb.Append($"<{rowTagName}RowCount>{rowCount}</{rowTagName}RowCount>");
            return sb.ToString();
        }

        #region helpers
        private static string AsNonNull(object value, string defaultValue = "")
        {
            // Treats both a CLR null and a database null as missing.
            if (value == null || value == DBNull.Value)
            {
                return defaultValue;
            }
            return value.ToString();
        }

        private static Func<object, string> DefaultValueFormatter(bool fixNulls = true)
        {
            return val =>
            {
                if (!fixNulls)
                {
                    return val == null || val == DBNull.Value ? null : val.ToString();
                }
                return AsNonNull(val);
            };
        }
        #endregion
    }
}
