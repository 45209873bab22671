namespace InstCert.ValvoVex
{
    public class AssemblyConstants
    {
        public const string COMPANY_NAME = "Fabrikam Ltd";
        public const string COPYRIGHT = "Copyright © 2001-2021 Fabrikam Ltd and/or one of its subsidiaries or affiliates. All rights reserved.";
        public const string TRADEMARK = "ValvoVex is a trademark of Fabrikam Ltd";
        public const string PRODUCT_NAME_DMZ = "ValvoVex Transfer";
        /// <summary>
        /// As a const, this value is compiled into every referencing assembly, so changing it needs
        /// those assemblies rebuilt.
        /// </summary>
        public const string PRODUCT_VERSION = "13.0.3.41";
    }
}
