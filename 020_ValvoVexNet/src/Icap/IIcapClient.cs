/*
 * Declares the contract for a disposable ICAP client. It holds timeout, retry, body chunk size,
 * preview and custom header settings, and offers Connect, Options, and ReqMod and RespMod calls
 * that return a Stream for the message body.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ValvoVex.Net.Icap
{
    public interface IIcapClient : IDisposable
    {
        // Connection settings
        int ConnectionTimeout { get; set; }
        int MaxConnectionAttempts { get; set; }
        int SendTimeout { get; set; }
        int ReceiveTimeout { get; set; }

        // Specific Client colorings
        int MaxBodyChunkSize { get; set; }
        bool AllowNoContentResult { get; set; }

        // Preview support
        bool IsPreview { get; set; }
        int PreviewCount { get; set; }

        // Custom client headers
        IDictionary<string, string> CustomHeaders { get; }  // Adds headers like x-authenticated-user

        bool DataAvailable { get; }

        void Connect();
        void Options();

        Stream ReqMod(string RequestHeaders, bool WithBody);

        Stream RespMod(string RequestHeaders, string ResponseHeaders, bool WithBody);

        /// <summary>
        /// The returned IcapResponse has IsContinue, IsSuccess and IsNoContent for checking the
        /// status.
        /// </summary>
        IcapResponse GetResponse();

        void Close();
    }
}
