namespace ValvoVex
{
    /// <summary>
    /// shared constants used in various ValvoVex projects
    /// </summary>
    public class AssemblyConstants
    {
        public const string COMPANY_NAME = "Northwind Data Systems";

        public const string COPYRIGHT = "Copyright © 2001-2021 Northwind Data Systems and/or one of its subsidiaries or affiliates. All rights reserved.";

        public const string TRADEMARK = "ValvoVex is a trademark of Northwind Data Systems";

        public const string PRODUCT_NAME_DMZ = "ValvoVex Transfer";

        /// <summary>
        /// Being const, this value is compiled into each project that reads it, so changing it
        /// takes effect there only after that project is rebuilt.
        /// </summary>
        public const string PRODUCT_VERSION = "13.0.3.41";

    }
}
