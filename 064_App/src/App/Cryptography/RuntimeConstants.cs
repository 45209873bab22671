/*
 * Holds shared static strings and byte arrays for line breaks, separators and empty buffers, all
 * filled once by the static constructor before the class is first used. NewLine follows
 * Environment.NewLine, FrameworkTag comes from the runtime's major version, and NewLineBytes is
 * derived from NewLine.
 */
using System;
using System.Configuration;

namespace App.Cryptography {
    internal class RuntimeConstants {
        public static string GetNewLine() {
            return Environment.NewLine;
        }

        public static string GetFrameworkTag() {
            // On a runtime whose major version is 4, this returns "DN4".
            return "DN" + System.Environment.Version.Major;
        }

        public static string GetFrameworkName() {
            return ".NET 4.0";
        }

        public static int GetOsMajorVersion() {
            return System.Environment.OSVersion.Version.Major;
        }

        static RuntimeConstants() {
            EmptyBytes = new byte[0];
            EmptyChars = new char[0];
            CarriageReturn = new string((char)13, 1);
            LineFeed = new string((char)10, 1);
            ColonSeparator = ':'.ToString();
            // CarriageReturn and LineFeed must already be assigned, because CrLf is built from
            // them.
            CrLf = CarriageReturn + LineFeed;
            CarriageReturnBytes = new byte[]{13};
            LineFeedBytes = new byte[]{10};
            SpaceBytes = new byte[]{32};
            TabBytes = new byte[]{9};
            CrLfBytes = new byte[]{13, 10};
            DoubleCrLfBytes = new byte[]{13, 10, 13, 10};
            // NewLine must be set before NewLineBytes, which is derived from it.
            NewLine = GetNewLine();
            NewLineBytes = StringUtil.Et(NewLine);
            FrameworkTag = GetFrameworkTag();

            // Any exception from GetConfig is caught so that a configuration problem cannot fail
            // type initialization, which would leave every member of the class unusable.
            try {
                ConfigurationSettings.GetConfig("");
            } catch(Exception) {
            }
        }

        public static byte[] EmptyBytes;
        public static char[] EmptyChars;
        public static string CarriageReturn;
        public static string LineFeed;
        public static string ColonSeparator;
        public static string CrLf;
        public static byte[] CarriageReturnBytes;
        public static byte[] LineFeedBytes;
        public static byte[] SpaceBytes;
        public static byte[] TabBytes;
        public static byte[] CrLfBytes;
        public static byte[] DoubleCrLfBytes;
        public static string NewLine;
        public static byte[] NewLineBytes;
        public static string FrameworkTag;
    }
}
