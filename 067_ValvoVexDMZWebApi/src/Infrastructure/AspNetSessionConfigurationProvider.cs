/*
 * Reads the ASP.NET session-state timeout from web configuration once, in the constructor. It
 * exposes that value in whole minutes as the session, access-token and refresh-token timeouts, so
 * all three are always equal.
 */
using System;
using System.Web.Configuration;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public class AspNetSessionConfigurationProvider : ISessionConfigurationProvider
    {
        private const string SESSIONSTATE_SECTION_PATH = "system.web/sessionState";

        public int AccessTokenTimeout { get; }
        public int RefreshTokenTimeout { get; }
        public int SessionTimeout { get; }

        public AspNetSessionConfigurationProvider()
        {
            var sessionStateSection = (SessionStateSection)WebConfigurationManager.GetSection(SESSIONSTATE_SECTION_PATH);

            // TotalMinutes is a double, and Convert.ToInt32 rounds it to the nearest even integer,
            // so a timeout of 20.5 minutes becomes 20.
            SessionTimeout = Convert.ToInt32(sessionStateSection.Timeout.TotalMinutes);
            AccessTokenTimeout = SessionTimeout;
            RefreshTokenTimeout = SessionTimeout;
        }
    }
}
