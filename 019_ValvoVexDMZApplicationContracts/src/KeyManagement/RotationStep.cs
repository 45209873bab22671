namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    /// <summary>
    /// Order of rotation steps: files, fields, then a follow-up pass of each.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum RotationStep : int
    {
        Files = 0,
        Fields = 1,
        FilesFollowUp = 2,
        FieldsFollowUp = 3,

        // Names the key management service uses for the same steps.
        EncryptedFilesInitial = Files,
        PreviousPublicKeyUpdate = Fields,
        EncryptedFilesFollowUp = FilesFollowUp,
        PreviousPublicKeyUpdateFollowUp = FieldsFollowUp
    }
}
