/*
 * Publishes queue activity as an event source: event 1 when an item is enqueued and event 2 when
 * one is dequeued, with its transit time. Each public overload gathers environment values (trial
 * flag, edition, assembly version, app virtual path and machine name) and passes them, with the
 * caller's numbers, to the matching [Event] method. That method's WriteEvent call binds to
 * V1EventSource's override, so the event also goes to New Relic.
 */
using System.Diagnostics.Tracing;
using System.Reflection;
using System.Web;
using ElviRa.Licensing;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventTracing
{
	[EventSource(Name = "V1-EventSource-EventQueue")]
	public class EventQueueEventSource : V1EventSource
	{
		[NonEvent]
		public virtual void Enqueued(int queueLength)
		{
			// The environment values are read again on every call rather than cached, so a
			// licensing change shows up in the next event.
			var env_IsTrial = LicensingSettings.Current.IsTrial;
			var env_edition = LicensingSettings.Edition.ToString();
			var env_version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
			var env_instanceName = HttpRuntime.AppDomainAppVirtualPath.WithoutLeading("/");
			var env_serverName = System.Environment.MachineName;
			Enqueued(queueLength, env_IsTrial, env_edition, env_version, env_instanceName, env_serverName);
		}

		/// <summary>
		/// This method is private but is still found by V1EventSource's reflection, because that
		/// search includes non-public methods. Its parameter names become the New Relic attribute
		/// names.
		/// </summary>
		[Event(1)]
		private void Enqueued(int queueLength, bool env_IsTrial, string env_edition, string env_version, string env_instanceName, string env_serverName)
		{
			WriteEvent(1, queueLength, env_IsTrial, env_edition, env_version, env_instanceName, env_serverName);
		}

		[NonEvent]
		public virtual void Dequeued(long transitTimeInMilliseconds, int queueLength)
		{
			var env_IsTrial = LicensingSettings.Current.IsTrial;
			var env_edition = LicensingSettings.Edition.ToString();
			var env_version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
			var env_instanceName = HttpRuntime.AppDomainAppVirtualPath.WithoutLeading("/");
			var env_serverName = System.Environment.MachineName;
			Dequeued(transitTimeInMilliseconds, queueLength, env_IsTrial, env_edition, env_version, env_instanceName, env_serverName);
		}

		/// <summary>
		/// The parameter order must match the argument order given to WriteEvent, because
		/// V1EventSource pairs names with arguments by position.
		/// </summary>
		[Event(2)]
		public void Dequeued(long transitTimeInMilliseconds, int queueLength, bool env_IsTrial, string env_edition, string env_version, string env_instanceName, string env_serverName)
		{
			WriteEvent(2, transitTimeInMilliseconds, queueLength, env_IsTrial, env_edition, env_version, env_instanceName, env_serverName);
		}
	}
}
