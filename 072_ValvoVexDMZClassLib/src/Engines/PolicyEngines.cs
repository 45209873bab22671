using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Password aging policies of the current organization (passwordpolicies).</summary>
    public interface IPasswordAgingPolicyEngine
    {
        int Add(string name, string description, int passwordAgeTime, bool warnEnabled, int passwordAgeWarn, bool graceEnabled,
            int passwordAgeGrace, int orgId, bool removable);

        PasswordAgingPolicyDto GetDetails(int id);

        List<PasswordAgingPolicyDto> List(out OutCollectionInfo collectionInfo, string sortBy, bool sortAscending, int pageNum, int perPage);
    }

    /// <summary>User expiration policies of the current organization (expirationpolicies); Add takes the option bits as a comma list.</summary>
    public interface IExpirationPolicyEngine
    {
        int Add(string name, string description, string bits, DateTime expireDate, int creationExpireTime, int activityExpireTime,
            int signonExpireNumber, int expireWarnTime, int orgID, bool removable);

        ExpirationPolicyDto GetDetails(int id);

        List<ExpirationPolicyDto> List(out OutCollectionInfo collectionInfo, string sortBy, bool sortAscending, int pageNum, int perPage);
    }

    public class PasswordAgingPolicyEngine : SILSubEngine, IPasswordAgingPolicyEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public PasswordAgingPolicyEngine(SILGlobals globs, IGlobalEngine engine)
        {
            m_globs = globs;
            m_engine = (SILEngine)engine;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        public int Add(string name, string description, int passwordAgeTime, bool warnEnabled, int passwordAgeWarn, bool graceEnabled,
            int passwordAgeGrace, int orgId, bool removable)
        {
            Engine.ClearError();
            int inst = orgId != 0 ? orgId : User.InstID;
            if (User.Permission < (int)UserPermissionType.Admin)
                return Fail(ErrForbidden, "Only administrators may add policies") ? 0 : 0;
            if (string.IsNullOrWhiteSpace(name) || passwordAgeTime < 0 || (warnEnabled && passwordAgeWarn < 0) || (graceEnabled && passwordAgeGrace < 0))
                return Fail(5000, "Invalid password aging policy") ? 0 : 0;
            if (Count("SELECT COUNT(*) FROM passwordpolicies WHERE InstID=@i AND Name=@n", P("@i", inst, "@n", name)) > 0)
                return Fail(5000, "A policy named " + name + " already exists") ? 0 : 0;
            string newId = string.Empty;
            Globs.objUtility.MakeNewPasswordPolicyID(ref newId);
            if (!int.TryParse(newId, out int id) || Insert("passwordpolicies", new Dictionary<string, object>
            {
                { "ID", id }, { "InstID", inst }, { "Name", name }, { "Description", description ?? string.Empty }, { "PasswordAgeTime", passwordAgeTime },
                { "PasswordAgeWarn", passwordAgeWarn }, { "PasswordAgeWarnEnabled", warnEnabled ? 1 : 0 },
                { "PasswordAgeGrace", passwordAgeGrace }, { "PasswordAgeGraceEnabled", graceEnabled ? 1 : 0 },
            }) == 0 && Engine.ErrorCode != 0)
                return 0;
            return id;
        }

        private const string Select = "SELECT passwordpolicies.*, (SELECT COUNT(*) FROM users WHERE users.InstID=passwordpolicies.InstID AND users.PasswordPolicy=passwordpolicies.ID) AS NumUsing";

        private static PasswordAgingPolicyDto FromRow(DataRow r) => new PasswordAgingPolicyDto
        {
            Id = I(r, "ID"), Name = S(r, "Name"), Description = S(r, "Description"), PasswordAgeTime = I(r, "PasswordAgeTime"),
            PasswordAgeWarn = I(r, "PasswordAgeWarn"), PasswordAgeWarnEnabled = I(r, "PasswordAgeWarnEnabled") != 0,
            PasswordAgeGrace = I(r, "PasswordAgeGrace"), PasswordAgeGraceEnabled = I(r, "PasswordAgeGraceEnabled") != 0, NumUsing = I(r, "NumUsing"),
        };

        public PasswordAgingPolicyDto GetDetails(int id)
        {
            Engine.ClearError();
            DataRow r = Row(Select + " FROM passwordpolicies WHERE ID=@id AND InstID=@i", P("@id", id, "@i", User.InstID));
            if (r == null && Engine.ErrorCode == 0)
                Fail(ErrNotFound, "Password aging policy " + id + " was not found");
            return r == null ? null : FromRow(r);
        }

        public List<PasswordAgingPolicyDto> List(out OutCollectionInfo collectionInfo, string sortBy, bool sortAscending, int pageNum, int perPage)
        {
            Engine.ClearError();
            collectionInfo = new OutCollectionInfo();
            DataTable t = Page(Select, "FROM passwordpolicies WHERE InstID=@i", P("@i", User.InstID), ref collectionInfo, pageNum, perPage,
                SortColumn(sortBy, "Name", "Name", "PasswordAgeTime"), sortAscending);
            return t?.Rows.Cast<DataRow>().Select(FromRow).ToList();
        }
    }

    public class ExpirationPolicyEngine : SILSubEngine, IExpirationPolicyEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public ExpirationPolicyEngine(SILGlobals globs, IGlobalEngine engine)
        {
            m_globs = globs;
            m_engine = (SILEngine)engine;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        public int Add(string name, string description, string bits, DateTime expireDate, int creationExpireTime, int activityExpireTime,
            int signonExpireNumber, int expireWarnTime, int orgID, bool removable)
        {
            Engine.ClearError();
            int inst = orgID != 0 ? orgID : User.InstID;
            if (User.Permission < (int)UserPermissionType.Admin)
                return Fail(ErrForbidden, "Only administrators may add policies") ? 0 : 0;
            if (string.IsNullOrWhiteSpace(name))
                return Fail(5000, "An expiration policy needs a name") ? 0 : 0;
            if (Count("SELECT COUNT(*) FROM expirationpolicies WHERE InstID=@i AND Name=@n", P("@i", inst, "@n", name)) > 0)
                return Fail(5000, "A policy named " + name + " already exists") ? 0 : 0;
            string newId = string.Empty;
            Globs.objUtility.MakeNewExpirationPolicyID(ref newId);
            if (!int.TryParse(newId, out int id) || Insert("expirationpolicies", new Dictionary<string, object>
            {
                { "ID", id }, { "InstID", inst }, { "Name", name }, { "Description", description ?? string.Empty }, { "Opts", (bits ?? string.Empty).Split(',').Aggregate(0L, (opts, bit) => long.TryParse(bit, out long b) ? opts | b : opts) },
                { "ExpireDate", expireDate == DateTime.MinValue ? (object)DBNull.Value : expireDate }, { "ExpireWarnTime", expireWarnTime },
                { "ActivityExpireTime", activityExpireTime }, { "CreationExpireTime", creationExpireTime }, { "SignonExpireNumber", signonExpireNumber },
            }) == 0 && Engine.ErrorCode != 0)
                return 0;
            return id;
        }

        private const string Select = "SELECT expirationpolicies.*, (SELECT COUNT(*) FROM users WHERE users.InstID=expirationpolicies.InstID AND users.ExpirationPolicy=expirationpolicies.ID) AS NumUsing";

        private static ExpirationPolicyDto FromRow(DataRow r) => new ExpirationPolicyDto
        {
            Id = I(r, "ID"), Name = S(r, "Name"), Description = S(r, "Description"), Opts = L(r, "Opts"),
            ExpireDate = D(r, "ExpireDate"), ExpireWarnTime = I(r, "ExpireWarnTime"), ActivityExpireTime = I(r, "ActivityExpireTime"),
            CreationExpireTime = I(r, "CreationExpireTime"), SignonExpireNumber = I(r, "SignonExpireNumber"), NumUsing = I(r, "NumUsing"),
            ExpireAfterActivityIncludesPkgs = (L(r, "Opts") & 1024) != 0, ExpirationNotice = (L(r, "Opts") & 64) != 0,
        };

        public ExpirationPolicyDto GetDetails(int id)
        {
            Engine.ClearError();
            DataRow r = Row(Select + " FROM expirationpolicies WHERE ID=@id AND InstID=@i", P("@id", id, "@i", User.InstID));
            if (r == null && Engine.ErrorCode == 0)
                Fail(ErrNotFound, "Expiration policy " + id + " was not found");
            return r == null ? null : FromRow(r);
        }

        public List<ExpirationPolicyDto> List(out OutCollectionInfo collectionInfo, string sortBy, bool sortAscending, int pageNum, int perPage)
        {
            Engine.ClearError();
            collectionInfo = new OutCollectionInfo();
            DataTable t = Page(Select, "FROM expirationpolicies WHERE InstID=@i", P("@i", User.InstID), ref collectionInfo, pageNum, perPage,
                SortColumn(sortBy, "Name", "Name"), sortAscending);
            return t?.Rows.Cast<DataRow>().Select(FromRow).ToList();
        }
    }
}
