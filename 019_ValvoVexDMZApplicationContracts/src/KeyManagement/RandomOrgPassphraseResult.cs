/*
 * Returns a generated passphrase string beside the base error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using System;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class RandomOrgPassphraseResult : HasErrorResult
    {
        public String Passphrase { get; set; }
    }
}
