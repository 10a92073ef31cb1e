using System;
using System.Threading;
using CF_GarrozoLib;

namespace BrivaLix
{
    /// <summary>
    /// A location provider that asks its device for a position once a second while started. It is
    /// Available while the device has one, and raises LocationChanged when the position changes
    /// (on the polling thread).
    /// </summary>
    public abstract class PollingLocationProvider : ILocationProvider, IDisposable
    {
        const int PollInterval = 1000;

        Timer timer;
        GeoLocation currentLocation = new GeoLocation(0, 0);
        bool available;

        public event EventHandler LocationChanged;

        /// <summary>
        /// The last position the device gave; 0, 0 until it gives one.
        /// </summary>
        public GeoLocation CurrentLocation
        {
            get { return currentLocation; }
        }

        public bool Available
        {
            get { return available; }
        }

        /// <summary>
        /// Whether the device exists on this phone.
        /// </summary>
        public abstract bool Detected { get; }

        /// <summary>
        /// The device's position now, or null when it has none.
        /// </summary>
        protected abstract GeoLocation ReadLocation();

        protected virtual void OpenDevice()
        {
        }

        protected virtual void CloseDevice()
        {
        }

        public void Start()
        {
            lock (this)
            {
                if (timer != null)
                    return;
                OpenDevice();
                timer = new Timer(Poll, null, 0, PollInterval);
            }
        }

        public void Stop()
        {
            lock (this)
            {
                if (timer == null)
                    return;
                timer.Dispose();
                timer = null;
                available = false;
                CloseDevice();
            }
        }

        public void Dispose()
        {
            Stop();
        }

        void Poll(object state)
        {
            bool changed = false;
            lock (this)
            {
                if (timer == null)
                    return;
                GeoLocation location = ReadLocation();
                if (location != null)
                {
                    changed = !available || location.Latitude != currentLocation.Latitude || location.Longitude != currentLocation.Longitude;
                    currentLocation = location;
                }
                else
                {
                    changed = available;
                }
                available = location != null;
            }
            if (changed && LocationChanged != null)
            {
                try
                {
                    LocationChanged(this, new EventArgs());
                }
                catch (Exception e)
                {
                    SystemLog.Exception(e);
                }
            }
        }
    }
}
