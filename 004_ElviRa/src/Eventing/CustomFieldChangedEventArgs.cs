/*
 * Event arguments naming the definition asset whose custom field changed; the property stays
 * settable.
 */
using System;

namespace ElviRa.Eventing
{
    public class CustomFieldChangedEventArgs : EventArgs
    {
        public Oid AssetOid { get; set; }
    }
}
