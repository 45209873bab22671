/*
 * Delegate type whose handlers take the raising object and an ActionChangeEventArgs.
 */
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;

namespace Priveren.DMZ.Import;

public delegate void ProgressChangeEventHandler(object sender, ActionChangeEventArgs e);
