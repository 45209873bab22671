namespace ValvoVex
{
	/// <summary>
	/// These are const values, so they are copied into any assembly that compiles against them, and
	/// changing them requires rebuilding those assemblies.
	/// </summary>
	public class AssemblyConstants
	{
		public const string COMPANY_NAME = "Sample Vendor Inc.";
		public const string COPYRIGHT = "Copyright © 2001-2021 Sample Vendor Inc. and/or one of its subsidiaries or affiliates. All rights reserved.";
		public const string TRADEMARK = "ValvoVex is a trademark of Sample Vendor Inc.";
		public const string PRODUCT_NAME_DMZ = "ValvoVex Transfer";
		public const string PRODUCT_VERSION = "13.0.0.28";
	}
}
