/*
 * Exception raised when an event cannot be processed; it keeps the entry and asset involved so the
 * message can describe them. The base message is empty, and Message is rebuilt from the captured
 * objects on every read.
 */
using System;
using System.Text;

namespace ElviRa.Eventing
{
    public class EventProcessingException : Exception
    {
        private readonly IEventEntry _entry;
        private readonly Asset _asset;

        public EventProcessingException(IEventEntry entry, Asset asset, Exception inner)
            : base("", inner)
        {
            _entry = entry;
            _asset = asset;
        }

        public override string Message
        {
            get
            {
                var sb = new StringBuilder();
                sb.Append("Error processing event: ");
                sb.AppendLine();
                // Only an EventEntry carries PreviousAudit, so any other IEventEntry, or a null
                // one, prints the placeholder instead. An EventEntry renders through its ToString
                // as asset token, instigator token and definition name.
                var entry = _entry as EventEntry;
                if (entry != null)
                {
                    sb.AppendFormat("{0}, created {1}, previous audit: {2}; ", _entry, _entry.Created, entry.PreviousAudit);
                }
                else
                {
                    sb.Append("[no event entry captured]");
                }

                sb.AppendLine();

                if (_asset != null)
                {
                    sb.Append(_asset);
                }
                else
                {
                    sb.Append("[no event asset captured].");

                }

                return sb.ToString();
            }
        }
    }
}
