using System;

namespace Microsoft.WindowsMobile.Samples.Location
{
    // Change notification structures
    // State change notification
    /// <summary>
    /// Event arguments for DeviceStateChanged events
    /// </summary>
    public class DeviceStateChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Set only in the constructor, so every handler of the event sees the same state.
        /// </summary>
        private GpsDeviceState deviceState;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="deviceState">The new state of the device</param>
        public DeviceStateChangedEventArgs(GpsDeviceState deviceState)
        {
            this.deviceState = deviceState;
        }

        /// <summary>
        /// The new DeviceState
        /// </summary>
        public GpsDeviceState DeviceState
        {
            get { return deviceState; }
        }
    }
}
