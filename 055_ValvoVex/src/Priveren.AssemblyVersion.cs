namespace ValvoVex
{
    public class AssemblyConstants
    {
        public const string COMPANY_NAME = "Contoso Ltd.";
        public const string COPYRIGHT = @"Copyright © 2001-2021 Contoso Ltd. and/or one of its subsidiaries or affiliates. All rights reserved.";
        public const string TRADEMARK = @"ValvoVex is a trademark of Contoso Ltd.";
        public const string PRODUCT_NAME_DMZ = @"ValvoVex Transfer";
        /// <summary>
        /// The version is kept as four-part dotted text, not as a parsed Version value.
        /// </summary>
        public const string PRODUCT_VERSION = @"13.0.3.41";
    }
}
