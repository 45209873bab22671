namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILUtility
    {
        /// <summary>
        /// An e-mail address shown without giving it away: the first character of the name, "***"
        /// and the domain ("j***@example.com"); text without "@" gives "***".
        /// </summary>
        public static string MaskEmail(string email)
        {
            if (string.IsNullOrEmpty(email))
                return string.Empty;
            int at = email.IndexOf('@');
            if (at <= 0)
                return "***";
            return email.Substring(0, 1) + "***" + email.Substring(at);
        }

        /// <summary>An unset value counts as false.</summary>
        public static bool IntToBool(int? value)
        {
            return value.HasValue && IntToBool(value.Value);
        }
    }
}
