namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>Error numbers of the organization and key handlers, by the request they belong to.</summary>
    public static class ErrorCodes
    {
        public static class GeneralPurpose { public const int OrgIdInvalid = 2056; }
        public static class UpdateOrg { public const int PropertyToModifyNotDefined = 2850; }
        public static class BeginKeyRotation { public const int StrongPassphraseRequired = 2851; }
        public static class KeyRotationSchedule { public const int InvalidSchedule = 2852; }
    }

    /// <summary>Numbers of the messages that go with ErrorCodes.</summary>
    public static class Messages
    {
        public static class GeneralPurpose { public const int OrgIdInvalid = 60101; }
        public static class UpdateOrg { public const int PropertyToModifyNotDefined = 60110; }
        public static class BeginKeyRotation { public const int StrongPassphraseRequired = 60111; public const int PassphraseAlreadyInUse = 60112; }
        public static class KeyRotationSchedule { public const int InvalidSchedule = 60113; }
    }
}
