using System;
using System.Runtime.InteropServices;
using System.Security.Principal;

namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// Grants account rights (e.g. SeServiceLogonRight) through the Windows LSA policy.
    /// </summary>
    public static class LsaUtility
    {
        private const int POLICY_CREATE_ACCOUNT = 0x00000010;
        private const int POLICY_LOOKUP_NAMES = 0x00000800;
        private const int ERROR_NOT_SUPPORTED = 50;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct LSA_UNICODE_STRING
        {
            public ushort Length;
            public ushort MaximumLength;
            public IntPtr Buffer;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct LSA_OBJECT_ATTRIBUTES
        {
            public int Length;
            public IntPtr RootDirectory;
            public IntPtr ObjectName;
            public int Attributes;
            public IntPtr SecurityDescriptor;
            public IntPtr SecurityQualityOfService;
        }

        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern uint LsaOpenPolicy(IntPtr systemName, ref LSA_OBJECT_ATTRIBUTES attributes, int access, out IntPtr policyHandle);

        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern uint LsaAddAccountRights(IntPtr policyHandle, byte[] accountSid, LSA_UNICODE_STRING[] userRights, int countOfRights);

        [DllImport("advapi32.dll")]
        private static extern uint LsaClose(IntPtr policyHandle);

        [DllImport("advapi32.dll")]
        private static extern int LsaNtStatusToWinError(uint status);

        /// <summary>
        /// Grants the right to the account. Returns 0 on success, else a Windows error code.
        /// </summary>
        public static int SetRight(string accountName, string right)
        {
            byte[] sid;
            try
            {
                var identifier = (SecurityIdentifier)new NTAccount(accountName).Translate(typeof(SecurityIdentifier));
                sid = new byte[identifier.BinaryLength];
                identifier.GetBinaryForm(sid, 0);
            }
            catch (Exception)
            {
                return 1332; // ERROR_NONE_MAPPED
            }

            IntPtr rightBuffer = Marshal.StringToHGlobalUni(right);
            try
            {
                var attributes = new LSA_OBJECT_ATTRIBUTES { Length = Marshal.SizeOf(typeof(LSA_OBJECT_ATTRIBUTES)) };
                uint status = LsaOpenPolicy(IntPtr.Zero, ref attributes, POLICY_CREATE_ACCOUNT | POLICY_LOOKUP_NAMES, out IntPtr policy);
                if (status != 0)
                    return LsaNtStatusToWinError(status);
                try
                {
                    var rights = new[]
                    {
                        new LSA_UNICODE_STRING
                        {
                            Buffer = rightBuffer,
                            Length = (ushort)(right.Length * 2),
                            MaximumLength = (ushort)((right.Length + 1) * 2)
                        }
                    };
                    status = LsaAddAccountRights(policy, sid, rights, 1);
                    return status == 0 ? 0 : LsaNtStatusToWinError(status);
                }
                finally
                {
                    LsaClose(policy);
                }
            }
            catch (DllNotFoundException)
            {
                return ERROR_NOT_SUPPORTED;
            }
            catch (EntryPointNotFoundException)
            {
                return ERROR_NOT_SUPPORTED;
            }
            finally
            {
                Marshal.FreeHGlobal(rightBuffer);
            }
        }
    }
}
