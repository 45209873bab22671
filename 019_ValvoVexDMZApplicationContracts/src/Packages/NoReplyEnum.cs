namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Reply limits: all allowed, no reply-all, or no replies.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum NoReplyEnum
    {
        AllowAll = 0,

        DenyReplyAll = 1,

        DenyAllReplies = 2,

        // Names other parts use for the same values.
        EnableRepliesAndForwards = AllowAll
    }
}
