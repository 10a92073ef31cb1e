/*
 * Contract for a location source that can be started and stopped, raises LocationChanged, and
 * reports whether it is available.
 */
using System;

using CF_GarrozoLib;

namespace BrivaLix
{
    public interface ILocationProvider
    {
        void Start();
        void Stop();
        event EventHandler LocationChanged;
        GeoLocation CurrentLocation { get; }
        bool Available { get; }
    }
}
