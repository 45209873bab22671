namespace ValvoVex
{
	/// <summary>
	/// The constants provided in this class give specific
	/// values that identify this DLL vs. other DLLs.
	/// </summary>
	/// <exclude/>
	/// <hide/>
	public class AssemblyConstants
	{
		/// <summary>
		/// Provides the company name for the C# code.
		/// </summary>
		public const string COMPANY_NAME = "Fabrikam Group";

		/// <summary>
		/// Provides the copyright notice for the C# code.
		/// </summary>
		public const string COPYRIGHT = "Copyright © 2001-2021 Fabrikam Group and/or one of its subsidiaries or affiliates. All rights reserved.";

		/// <summary>
		/// Provides the Trademark for the C# code.
		/// </summary>
		public const string TRADEMARK = "ValvoVex is a trademark of Fabrikam Group";

		/// <summary>
		/// This is the name of the product where this DLL is built for.
		/// </summary>
		public const string PRODUCT_NAME_DMZ = "ValvoVex Transfer";

		/// <summary>
		/// The product version.
		/// </summary>
		public const string PRODUCT_VERSION = "13.0.3.41";
	}
}
