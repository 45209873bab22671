/*
 * Immutable name and value pair whose string form is the value's own ToString.
 */
namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    public class DataField
    {
        public string Name { get; }
        public object Value { get; }

        public DataField(string Name, object Value)
        {
            this.Name = Name;
            this.Value = Value;
        }

        public override string ToString()
        {
            // Throws NullReferenceException when Value is null.
            return Value.ToString();
        }
    }
}
