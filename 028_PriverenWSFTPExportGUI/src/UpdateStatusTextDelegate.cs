/*
 * Signature for callbacks that pass a status text string to the GUI.
 */
namespace Priveren.WSFTP.Export.GUI
{
    internal delegate void UpdateStatusTextDelegate(string Status);
}
