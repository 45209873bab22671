namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Holds every localized value of a classification type, unlike PackageClassificationType,
    /// which carries a single Value.
    /// </summary>
    public class PackageClassificationTypeDto
    {
        /// <summary>
        /// The id of the package classification type
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// the order relative to the other types
        /// </summary>
        public int OrderIndex { get; set; }

        /// <summary>
        /// The english value of the classification type
        /// </summary>
        public string ValueEn { get; set; }

        /// <summary>
        /// The french value of the classification type
        /// </summary>
        public string ValueFr { get; set; }

        /// <summary>
        /// The german value of the classification type
        /// </summary>
        public string ValueDe { get; set; }

        /// <summary>
        /// The Spanish value of the classification type
        /// </summary>
        public string ValueEs { get; set; }

        /// <summary>
        /// The Japanese value of the classification type
        /// </summary>
        public string ValueJa { get; set; }

        /// <summary>
        /// The Chinese (simplified) value of the classification type
        /// </summary>
        public string ValueZhCn { get; set; }

        /// <summary>
        /// The Chinese (traditional) value of the classification type
        /// </summary>
        public string ValueZhTw { get; set; }
    }
}
