/*
 * Generates a random 20-character organisation passphrase for the caller once the shared
 * key-rotation gates pass. Characters are drawn one at a time from a static alphabet through the
 * RNG helper. The whole string is regenerated until it passes the two tests
 * BeginKeyRotationHandler also applies: strength according to SILUtility, and the key provider's
 * check that it results in a valid key.
 */
using System;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Features;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Crosscutting.Features;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public class GetRandomOrgPassphraseHandler : IRequestHandler<GetRandomOrgPassphraseRequest, RandomOrgPassphraseResult>
    {
        private const int PassphraseLength = 20;

        private static readonly char[] PassphraseChars;
        private static readonly char[] SkipPassphraseChars;

        private readonly SILUtility _utility;
        private readonly IOrgKeyProvider _orgKeyProvider;
        private readonly IHandlerAccessChecker _accessChecker;

        /// <summary>
        /// SkipPassphraseChars is assigned first because the Where lambda reads it while ToArray
        /// runs. The alphabet holds 26 lower-case and 26 upper-case letters, plus the digit string
        /// with each digit twice (20). It also holds 32 symbols, less the 6 skipped ones present
        /// (backslash, comma, apostrophe, both angle brackets, ampersand). That gives 98 entries,
        /// so each digit is twice as likely to be drawn as any letter.
        /// </summary>
        static GetRandomOrgPassphraseHandler()
        {
            SkipPassphraseChars = new [] { '\\', ',', '"', '\'', '<', '>', '&' };
            PassphraseChars = (
                ("abcdefghijklmnopqrstuvwxyz" +
                 "abcdefghijklmnopqrstuvwxyz".ToUpper() +
                 "01234567890123456789 `~!@#$%^&*()-_=+\\|[{]};:',<.>/?")
                .ToCharArray().Where(c => !SkipPassphraseChars.Contains(c))).ToArray();
        }

        public GetRandomOrgPassphraseHandler(SILUtility utility, IOrgKeyProvider orgKeyProvider, IHandlerAccessChecker accessChecker)
        {
            _utility = utility;
            _orgKeyProvider = orgKeyProvider;
            _accessChecker = accessChecker;
        }

        public RandomOrgPassphraseResult Handle(GetRandomOrgPassphraseRequest request)
        {
            var result = new RandomOrgPassphraseResult();
            if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name)) return result;
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;
            if (_accessChecker.CheckIsSystemOrg(result, request.OrgId, true)) return result;
            if (!_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.UserSpecific })) return result;

            result.Passphrase = GetRandomPassphrase();

            return result;
        }

        private string GetRandomPassphrase()
        {
            string passphrase;

            // The loop ends only when a candidate is both strong and results in a valid key.
            do
            {
                passphrase = GenerateRandomPassphrase();
            } while (!_utility.IsStrongPassphrase(passphrase) || !_orgKeyProvider.PassphraseResultsInValidKey(passphrase));

            return passphrase;
        }

        private static string GenerateRandomPassphrase()
        {
            var sb = new StringBuilder();
            while (sb.Length < PassphraseLength)
            {
                // The index goes straight into PassphraseChars, so the helper has to return a
                // value below the array length.
                var index = RNG.GenerateRandomInt(PassphraseChars.Length);
                sb.Append(PassphraseChars[index]);
            }

            return sb.ToString();
        }
    }
}
