/*
 * Enumerates file kinds: Any through MessageTemplate take 0 to 10 implicitly, then two explicit
 * members sit at 31 and 32, leaving 11 to 30 unassigned.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Files.Enum
{
    public enum FileTypeEnum
    {
        /// <summary>
        /// Any is 0, the value an unset field holds by default.
        /// </summary>
        Any,

        Text,

        HTML,

        CSV,

        XML,

        WebPost,

        AuditLog,

        Message,

        MessageArchive,

        MessageDraft,

        MessageTemplate,

        // render to script 
        Upload31 = 31,

        // render to app requested
        Upload32 = 32
    }
}
