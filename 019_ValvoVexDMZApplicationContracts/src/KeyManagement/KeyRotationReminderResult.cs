/*
 * Returns a nullable reminder date beside the base error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using System;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class KeyRotationReminderResult : HasErrorResult
    {
        public DateTime? ReminderDate { get; set; }
    }
}
