/*
 * Answers the server-info contract's version query with a fixed string.
 */
using ValvoVex.DMZ.Application.Contracts;

namespace ValvoVex.DMZ.Application
{
	public class ServerInfoService : IServerInfoService
	{
		public string GetVersion()
		{
			// Hard-coded literal, so every call returns the same value.
			return "11.2.3.140";
           }
	}
}
