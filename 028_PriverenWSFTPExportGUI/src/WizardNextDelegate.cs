/*
 * Signature for a parameterless callback that moves the wizard forward.
 */
namespace Priveren.WSFTP.Export.GUI
{
    internal delegate void WizardNextDelegate();

}
