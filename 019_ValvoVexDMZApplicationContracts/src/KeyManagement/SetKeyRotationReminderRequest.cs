/*
 * Carries a nullable reminder date for the organization in the base OrgRequest.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;
using System;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class SetKeyRotationReminderRequest : OrgRequest
    {
        public DateTime? ReminderDate { get; set; }
    }
}
