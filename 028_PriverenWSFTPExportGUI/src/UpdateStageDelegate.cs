/*
 * Signature for callbacks announcing a new export stage and its maximum value.
 */
using Priveren.WSFTP.Export.API;
using System;

namespace Priveren.WSFTP.Export.GUI
{
    internal delegate void UpdateStageDelegate(ExportStage Stage, Int64 Max);
}
