/*
 * Read-only event data that pairs an export stage with two action counters and a status message
 * for progress handlers.
 */
using System;
using Priveren.WSFTP.Export.WrapperAPI;

namespace Priveren.WSFTP.Export.API;

public class StageChangeEventArgs : EventArgs
{
	public readonly ExportStage Stage;

	public readonly long Actions;

	public readonly long Action;

	public readonly string Status;

	public StageChangeEventArgs(ExportStage stage, long actions, long action, string status)
	{
		Stage = stage;
		Actions = actions;
		Action = action;
		Status = status;
	}
}
