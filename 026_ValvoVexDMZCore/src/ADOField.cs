using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Adds nothing to DataField; it is the concrete type ADOFields creates.
    /// </summary>
    public class ADOField : DataField
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Name"></param>
        /// <param name="Value"></param>
        public ADOField(string Name, object Value) : base(Name, Value) { }
    }
}
