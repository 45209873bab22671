/*
 * Abstract base that gives each failed encryption record an error message.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public abstract class FailedEncryptedData
    {
        public String ErrorMessage { get; set; }
    }
}
