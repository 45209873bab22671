/*
 * Result of a logo update: the resulting logos, or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand
{
    public class LogosUpdateResult : HasErrorResult
    {
        public LogosDto LogosDto { get; set; }
    }
}
