/*
 * Two-value enum choosing between allowing and denying access.
 */
using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	public enum AccessKind
	{
		Allow,
		Deny,
	}
}
