/*
 * Defines the issue record returned by DbCheck, with a severity, a kind and optional details, all
 * settable only within this assembly.
 */
using System;

namespace InstMIDMZDBCheck
{
	public enum DbCheckIssueStatus
	{
		Info,
		Warning,
		Error
	}

	public enum DbCheckIssueType
	{
		TruncationRequired,
		ManyChangesRequired,
		FreeSpaceRequired,
		ErrorCheckingDatabase
	}

	public class DbCheckIssue
	{
		public DbCheckIssueStatus Status { get; internal set; }

		public DbCheckIssueType Type { get; internal set; }

		public string Details { get; internal set; }
	}
}
