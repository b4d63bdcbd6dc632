/*
 * Event arguments that wrap the raw EventEntry unchanged, so handlers can read its asset,
 * instigator, definition and timestamp.
 */
using System;

namespace ElviRa.Eventing
{
    public class DataChangedEventArgs : EventArgs
    {
        private readonly EventEntry _data;

        public DataChangedEventArgs(EventEntry data)
        {
            _data = data;
        }

        public EventEntry Data
        {
            get { return _data; }
        }
    }
}
