/*
 * Plain holder for certificate details, every field a string.
 */
namespace ValvoVex.DMZ.Application.Contracts.Logs
{
    public class Certificate
    {
        public string Type { get; set; }
        public string Subject { get; set; }
        public string CN { get; set; }
        public string Issuer { get; set; }
        public string IssuerCN { get; set; }
        public string Thumbprint { get; set; }
        /// <summary>
        /// The validity bounds are strings rather than DateTime, so any parsing or comparing of
        /// dates falls to whoever reads them.
        /// </summary>
        public string ValidAfter { get; set; }
        public string ValidUntil { get; set; }
        public string SubjectAlternativeName { get; set; }
        public string PrincipalName { get; set; }
    }

}
