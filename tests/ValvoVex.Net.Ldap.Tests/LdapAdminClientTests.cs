using System;
using System.Collections;
using ValvoVex.Net.Ldap;
using Xunit;

// LdapAdminClient against the private slapd that setup.sh starts (ldap://127.0.0.1:3899/).
public class LdapAdminClientTests
{
    private const string Server = "ldap://127.0.0.1:3899/dc=vvtest,dc=local";
    private const string Admin = "cn=admin,dc=vvtest,dc=local";

    private static LdapAdminClient Client(string password = "secret", string server = Server)
    {
        var client = new LdapAdminClient(server, Admin, password);
        client.UserObjClass = "inetOrgPerson";
        client.UsernameField = "uid";
        client.EmailField = "mail";
        client.MacroList = new ArrayList { "uid", "cn", "mail" };
        return client;
    }

    [Fact]
    public void SearchForUsernameReturnsTheUsersAttributesAndDN()
    {
        Hashtable user = Client().SearchForUsername("jdoe");

        Assert.Equal("uid=jdoe,ou=people,dc=vvtest,dc=local", user["mi:dn"]);
        Assert.Equal(new object[] { "John Doe" }, (object[])user["cn"]);
        Assert.Equal(new object[] { "jdoe@vvtest.local" }, (object[])user["mail"]);
    }

    [Fact]
    public void AServerGivenAsHostAndPortWithoutSchemeIsSearched()
    {
        Hashtable user = Client(server: "127.0.0.1:3899/dc=vvtest,dc=local").SearchForUsername("jdoe");

        Assert.Equal("uid=jdoe,ou=people,dc=vvtest,dc=local", user["mi:dn"]);
    }

    [Fact]
    public void WildcardsInAUsernameAreMatchedLiterally()
    {
        Assert.Null(Client().SearchForUsername("j*"));
    }

    [Fact]
    public void SearchForGroupsWithParenthesesInTheDNFindsNothing()
    {
        Hashtable groups = Client().SearchForGroups("cn=Sales (EMEA),ou=groups,dc=vvtest,dc=local");

        Assert.Empty(groups);
    }

    [Fact]
    public void SearchForUsersAllKeysEveryUserByLowerCaseUsername()
    {
        Hashtable users = Client().SearchForUsersAll();

        var keys = new ArrayList(users.Keys);
        keys.Sort(StringComparer.Ordinal);
        Assert.Equal(new object[] { "jdoe", "jsmith" }, keys.ToArray());
    }

    [Fact]
    public void SearchForUserByEmailFindsTheUser()
    {
        Hashtable user = Client().SearchForUserByEmail("jsmith@vvtest.local");

        Assert.Equal(new object[] { "JSmith" }, (object[])user["uid"]);
    }

    [Fact]
    public void TestConnectWithAWrongPasswordThrows()
    {
        Assert.ThrowsAny<Exception>(() => Client("wrong").TestConnect());
    }
}
