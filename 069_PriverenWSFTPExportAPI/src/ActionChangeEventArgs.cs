/*
 * Carries one long action value to handlers of action-change events.
 */
using System;
using Priveren.WSFTP.Export.WrapperAPI;

namespace Priveren.WSFTP.Export.API;

public class ActionChangeEventArgs : EventArgs
{
    public long Action;

    public ActionChangeEventArgs(long action)
    {
        Action = action;
    }
}
