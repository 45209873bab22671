using ActiveDs;

namespace ValvoVex.Net.Ldap.Util
{
	/// <summary>
	/// Hands out the ADSI objects LdapAdminClient works with.
	/// </summary>
	public static class ADSObjectFactory
	{
		/// <summary>
		/// The "LDAP:" namespace object, whose OpenDSObject binds to an entry with explicit credentials.
		/// </summary>
		public static IADsOpenDSObject GetLdapOpenDSObjectInstance()
		{
			return new LDAPNamespaceClass();
		}
	}
}
