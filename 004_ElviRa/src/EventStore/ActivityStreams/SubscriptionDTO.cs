/*
 * Maps a Subscription asset onto plain strings for the retrieval layer: the subscriber's ID, its
 * event definition, and the values of its filter terms.
 */
using ElviRa.Retrieval;

namespace ElviRa.EventStore.ActivityStreams {
    [AssetType("Subscription")]
	internal class SubscriptionDTO {
		[AttributeDefinition("Subscriber.ID")]
		public string Subscriber { get; set; }

		[AttributeDefinition("EventDefinition")]
		public string EventDefinition { get; set; }

		/// <summary>
		/// Each filter property selects the Value of the filter term whose AttributeToken matches
		/// the bracketed name, here Scope.ParentMeAndUp.
		/// </summary>
		[AttributeDefinition("FilterTerms[AttributeToken='Scope.ParentMeAndUp'].Value")]
		public string Scope { get; set; }

		[AttributeDefinition("FilterTerms[AttributeToken='Team'].Value")]
		public string Team { get; set; }

		[AttributeDefinition("FilterTerms[AttributeToken='Owners'].Value")]
		public string Owners { get; set; }

		[AttributeDefinition("FilterTerms[AttributeToken='Owner'].Value")]
		public string Owner { get; set; }

		[AttributeDefinition("FilterTerms[AttributeToken='Status'].Value")]
		public string Status { get; set; }

		[AttributeDefinition("FilterTerms[AttributeToken='ID'].Value")]
		public string FilterID { get; set; }
	}
}
