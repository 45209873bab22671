/*
 * Read-only event data that carries a status message to handlers.
 */
using System;

namespace Priveren.WSFTP.Export.API;

public class StatusChangeEventArgs : EventArgs
{
	public readonly string Status = string.Empty;

	public StatusChangeEventArgs(string Status)
	{
		this.Status = Status;
	}
}
