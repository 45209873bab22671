/*
 * Gives the WS_FTP version range that ExportConfig.ValidateSettings checks the installed version
 * against.
 */
using System;

namespace Priveren.WSFTP.Export.API;

public static class ExportConstants
{
    public static Version MinVersion = new(6, 0);

    public static Version MaxVersion = new(9, 0, 99);
}
