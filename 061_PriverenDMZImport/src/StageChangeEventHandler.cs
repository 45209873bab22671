/*
 * Delegate type whose handlers take the raising object and a StageChangeEventArgs.
 */
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;

namespace Priveren.DMZ.Import;

public delegate void StageChangeEventHandler(object sender, StageChangeEventArgs e);
