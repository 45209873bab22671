namespace ValvoVex
{
    public class AssemblyConstants
    {
        public const string COMPANY_NAME = "Initech Group";
        public const string COPYRIGHT = "Copyright © 2001-2021 Initech Group and/or one of its subsidiaries or affiliates. All rights reserved.";
        public const string TRADEMARK = "ValvoVex is a trademark of Initech Group";

        public const string PRODUCT_NAME_DMZ = "ValvoVex Transfer";
        /// <summary>
        /// Being const, this value is compiled into every referencing assembly, so they must be
        /// rebuilt after it changes.
        /// </summary>
        public const string PRODUCT_VERSION = "13.0.3.41";
    }
}
