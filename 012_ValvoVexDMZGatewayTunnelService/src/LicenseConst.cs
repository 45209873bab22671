namespace ValvoVex.DMZ.GatewayTunnelService
{
    /// <summary>
    /// The licence feature this service needs and the CheckFeature answer that allows it.
    /// </summary>
    internal static class LicenseConst
    {
        /// <summary>Feature id of ValvoVex Gateway (the id the configuration editor lists it under).</summary>
        public const int FID_GATEWAY = 13;

        /// <summary>CheckFeature returns 0 (no error) for a licensed feature.</summary>
        public const int FEATURE_RESULT_ALLOW = 0;
    }
}
