/*
 * Attaches a key/value pair to the current New Relic transaction and echoes it to trace output
 * under the category "TransactionTrace".
 */
using System.Diagnostics;
using NewRelic.Api.Agent;

namespace ElviRa.EventTracing
{
	public class NewRelicTransactionTrace : TransactionTrace
	{
		/// <summary>
		/// The agent is fetched once, when the type is initialised, and shared by all instances.
		/// </summary>
		private static readonly IAgent Smith = NewRelic.Api.Agent.NewRelic.GetAgent();

	    public void AddContext(string key, object value)
	    {
	        Smith.CurrentTransaction.AddCustomAttribute(key, value);
	        Trace.WriteLine(key + ": " + value, "TransactionTrace");
	    }
	}
}
