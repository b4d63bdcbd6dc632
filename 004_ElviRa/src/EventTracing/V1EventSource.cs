/*
 * Base for the program's event sources that mirrors every written event to New Relic as a custom
 * event. The constructor reflects over the concrete type once and records each [Event] method's
 * id, name and parameters. WriteEvent then uses that table to turn positional arguments into named
 * attributes before passing the event on to EventSource.
 */
using System.Collections.Generic;
using System.Diagnostics.Tracing;
using System.Linq;
using System.Reflection;

namespace ElviRa.EventTracing
{
	public abstract class V1EventSource : EventSource
	{
		protected V1EventSource()
		{
			var type = GetType();
			Meta = type
				.GetMethods(BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public)
				.Select(method => new {method, attribute = method.GetCustomAttribute<EventAttribute>()})
				.Where(p => p.attribute != null)
				.Select(p => new EventMeta
							 {
								 EventId = p.attribute.EventId,
								 Name = p.method.Name,
								 Params = p.method.GetParameters()
							 })
				.ToArray();
		}

		/// <summary>
		/// This hides EventSource.WriteEvent, so subclasses that call WriteEvent reach the New
		/// Relic recording first.
		/// </summary>
		[NonEvent]
		protected new void WriteEvent(int eventId, params object[] args)
		{
			NewRelic.Api.Agent.NewRelic.RecordCustomEvent(Name, GetAttributes(eventId, args));
			base.WriteEvent(eventId, args);
		}

		private IEnumerable<KeyValuePair<string, object>> GetAttributes(int eventId, object[] args)
		{
			// Metadata is picked by position, so event id 1 reads Meta[0]; this relies on Meta
			// listing the events in id order with no gaps. Arguments are paired with parameter
			// names by index, and then eventId and eventName are appended. For example,
			// Enqueued(5, ...) yields queueLength=5, ..., eventId=1, eventName=Enqueued.
			var meta = Meta[eventId-1];
			return meta.Params
				.Select((p, i) => new KeyValuePair<string, object>(p.Name, args[i]))
				.Append(new KeyValuePair<string, object>("eventId", eventId))
				.Append(new KeyValuePair<string, object>("eventName", meta.Name))
				.ToList();
		}

		private readonly EventMeta[] Meta;

		private struct EventMeta
		{
			public int EventId;
			public ParameterInfo[] Params;
			public string Name;
		}
	}
}
