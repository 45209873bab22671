namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>An address book entry of an unregistered recipient.</summary>
    public class SILContact
    {
        public string ID { get; set; }
        public string Name { get; set; }
        public string Email { get; set; }
    }
}
