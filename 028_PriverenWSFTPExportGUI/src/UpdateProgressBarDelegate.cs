/*
 * Signature for callbacks that report export progress as a 64-bit amount.
 */
using System;

namespace Priveren.WSFTP.Export.GUI
{
    internal delegate void UpdateProgressBarDelegate(Int64 Amount);

}
