using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILUserEngine
    {
        /// <summary>
        /// The address book of a user for the site's pages (ajax useraddressbooklist): the users of
        /// its organization ("user": ID = username, with login name) and its own entries ("unreg":
        /// ID = entry number), each as Type, ID, Name, Email, LoginName; filtered by the search
        /// text and sorted by Name or Email. When <paramref name="sameNames"/> is given it gets the
        /// full names (lower case) that more than one user carries.
        /// </summary>
        public List<SILDictionary<string, string>> UserListUserAddressBook(string userId, string search, string sortBy, string sortDirection,
            SILDictionary<string, string> sameNames)
        {
            Engine.ClearError();
            var list = new List<SILDictionary<string, string>>();
            DataRow owner = Row("SELECT InstID FROM users WHERE Username=@u", P("@u", userId ?? string.Empty));
            if (owner == null)
                return list;
            var parms = P("@u", userId, "@i", I(owner, "InstID"), "@s", "%" + (search ?? string.Empty) + "%");
            DataTable users = Rows("SELECT Username, LoginName, RealName, Email FROM users WHERE InstID=@i AND Deleted=0 AND Permission>=@p " +
                "AND (RealName LIKE @s OR Email LIKE @s OR LoginName LIKE @s)", new Dictionary<string, object>(parms) { { "@p", 10 } });
            foreach (DataRow r in users?.Rows.Cast<DataRow>() ?? Enumerable.Empty<DataRow>())
                list.Add(Entry("user", S(r, "Username"), S(r, "RealName"), S(r, "Email"), S(r, "LoginName")));
            DataTable own = Rows("SELECT ID, Name, Email FROM addressbook WHERE Username=@u AND (Name LIKE @s OR Email LIKE @s)", parms);
            foreach (DataRow r in own?.Rows.Cast<DataRow>() ?? Enumerable.Empty<DataRow>())
                list.Add(Entry("unreg", S(r, "ID"), S(r, "Name"), S(r, "Email"), string.Empty));
            if (sameNames != null)
                foreach (var g in list.Where(e => e["Type"] == "user").GroupBy(e => e["Name"].ToLowerInvariant()).Where(g => g.Count() > 1))
                    sameNames[g.Key] = g.Key;
            Func<SILDictionary<string, string>, string> key = e => string.Equals(sortBy, "Email", StringComparison.OrdinalIgnoreCase) ? e["Email"] : e["Name"];
            return (string.Equals(sortDirection, "desc", StringComparison.OrdinalIgnoreCase)
                ? list.OrderByDescending(key, StringComparer.OrdinalIgnoreCase) : list.OrderBy(key, StringComparer.OrdinalIgnoreCase)).ToList();
        }

        private static SILDictionary<string, string> Entry(string type, string id, string name, string email, string loginName)
        {
            return new SILDictionary<string, string>(string.Empty) { ["Type"] = type, ["ID"] = id, ["Name"] = name, ["Email"] = email, ["LoginName"] = loginName };
        }
    }
}
