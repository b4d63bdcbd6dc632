/*
 * Event arguments for a changed asset; they carry no data of their own.
 */
using System;

namespace ElviRa.Eventing
{
    public class AssetChangedEventArgs : EventArgs
    {
    }
}
