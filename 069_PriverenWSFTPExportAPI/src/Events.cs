namespace Priveren.WSFTP.Export.API
{
	// Event Handlers

	/// <summary>Defines the delegate handler for a "status changed" event.</summary>
	public delegate void StatusChangeEventHandler(object sender, StatusChangeEventArgs e);

	/// <summary>Defines the delegate handler for a "progress changed" event.</summary>
	public delegate void ProgressChangeEventHandler(object sender, ActionChangeEventArgs e);

	/// <summary>Defines the delegate handler for a "stage changed" event.</summary>
	public delegate void StageChangeEventHandler(object sender, StageChangeEventArgs e);
}
