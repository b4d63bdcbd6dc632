using System.Security.Principal;
using ElviRa.Data;
using ElviRa.Relational;
using ElviRa.Utility;

namespace ElviRa.Security
{
	public class DelegatedAuthenticator : RelationalAuthenticator
	{
		public DelegatedAuthenticator(ILocatorFor<IDataStore> dataStoreLocator, string identity, byte[] signingkey, System.TimeSpan ticketlifespan) : base(dataStoreLocator, identity, signingkey, ticketlifespan) { }
		protected override string FailedToAuthenticateMessage { get { return "Violation'Authentication'Forbidden"; } }

		protected override bool PasswordMatches(string password, byte[] storedhash)
		{
			return true; //anything passed as a password matches
		}
	}
}
