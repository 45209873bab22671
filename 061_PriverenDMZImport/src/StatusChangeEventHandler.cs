/*
 * Delegate type whose handlers take the raising object and a StatusChangeEventArgs.
 */
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;

namespace Priveren.DMZ.Import;

public delegate void StatusChangeEventHandler(object sender, StatusChangeEventArgs e);
