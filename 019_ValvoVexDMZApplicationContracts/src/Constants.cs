/*
 * Groups compile-time constants into nested static classes: assembly metadata strings, a contact
 * identifier prefix, and paging defaults and limits. Because these are const, their values are
 * copied into calling assemblies when those assemblies compile, so changing one needs the callers
 * rebuilt.
 */
using System;


namespace ValvoVex.DMZ.Application.Contracts
{
    public static class Constants
    {
        public static class Assembly
        {
            public const string COMPANY_NAME = "DrateRen Corporation";

            public const string PRODUCT_NAME = "ValvoVex Transfer";

            public const string COPYRIGHT = "Copyright © 2001-2021 DrateRen Corporation and/or one of its subsidiaries or affiliates. All rights reserved.";

            public const string TRADEMARK = "ValvoVex is a trademark of DrateRen Corporation";

            public const string VERSION = "13.0.3.41";
        }

        public static class Contact
        {
            public const string UNREG_PREFIX = "unreg_";
        }

        /// <summary>
        /// ContactListRequest passes the literals 1 and 25 to SetPaging instead of these constants.
        /// Changing the defaults here therefore leaves that request's defaults as they are.
        /// </summary>
        public static class Paging
        {
            public const int DEFAULT_PAGE_NUMBER = 1;

            public const int DEFAULT_PAGE_SIZE = 25;

            /// <summary>
            /// Upper bound on page size, eight times the default of 25.
            /// </summary>
            public const int MAX_PAGE_SIZE = 200;
        }
    }
}
