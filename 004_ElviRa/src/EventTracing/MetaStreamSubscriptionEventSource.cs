/*
 * Reports the lag of each processed meta-stream event, in minutes, as event 1 of its own event
 * source. The [NonEvent] overload adds the same environment values as the queue source and
 * forwards them to the [Event(1)] method, which writes through V1EventSource to both event
 * listeners and New Relic.
 */
using System.Diagnostics.Tracing;
using System.Reflection;
using System.Web;
using ElviRa.Licensing;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventTracing
{
	[EventSource(Name = "V1-EventSource-MetaSubscription")]
	public class MetaStreamSubscriptionEventSource : V1EventSource
	{
		[NonEvent]
		public void EventProcessed(double lagTimeinMinutes)
		{
			var env_IsTrial = LicensingSettings.Current.IsTrial;
			var env_edition = LicensingSettings.Edition.ToString();
			var env_version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
			var env_instanceName = HttpRuntime.AppDomainAppVirtualPath.WithoutLeading("/");
			var env_serverName = System.Environment.MachineName;
			EventProcessed(lagTimeinMinutes, env_IsTrial, env_edition, env_version, env_instanceName, env_serverName);
		}

		/// <summary>
		/// The arguments are given to WriteEvent in parameter order, which the positional name
		/// pairing in V1EventSource relies on.
		/// </summary>
		[Event(1)]
		public void EventProcessed(double lagTimeinMinutes, bool env_IsTrial, string env_edition, string env_version, string env_instanceName, string env_serverName)
		{
			WriteEvent(1, lagTimeinMinutes, env_IsTrial, env_edition, env_version, env_instanceName, env_serverName);
		}
	}
}
