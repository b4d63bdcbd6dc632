using System.Security;
using System.Security.Principal;
using System.Threading;
using ElviRa.Data;
using ElviRa.Relational;
using ElviRa.Utility;

namespace ElviRa.Security
{
	public class WindowsIntegratedAuthenticator : DelegatedAuthenticator
	{
		public WindowsIntegratedAuthenticator(ILocatorFor<IDataStore> dataStoreLocator, string identity, byte[] signingkey, System.TimeSpan ticketlifespan) : base(dataStoreLocator, identity, signingkey, ticketlifespan) { }
		protected override string EffectiveUsername(string principal)
		{
			IIdentity identity = Thread.CurrentPrincipal.Identity;
			if(!identity.IsAuthenticated)
				throw new SecurityException("Violation'Authentication'MissingCredentials");
			return identity.Name;
		}


	}
}
