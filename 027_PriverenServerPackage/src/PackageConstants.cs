using System;
using System.Security.Cryptography;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// Desecribe min/max package data definition
	/// </summary>
	public static class PackageConstants
	{
		/// <summary>
		/// Load rejects a summary whose namespace version falls outside MinPackage to MaxPackage,
		/// inclusive.
		/// </summary>
		public static Version MinPackage = new Version("1.0");
		public static Version MaxPackage = new Version("1.0");
	}
}
