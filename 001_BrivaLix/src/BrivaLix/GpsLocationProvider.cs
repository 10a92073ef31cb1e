/*
 * Supplies GPS coordinates through the polling base class: the device counts as detected unless
 * its state is Unknown, and each read gives a location or null.
 */
using CF_GarrozoLib;
using Microsoft.WindowsMobile.Samples.Location;

namespace BrivaLix
{
    /// <summary>
    /// Location from the phone's GPS device, while it has a fix.
    /// </summary>
    public class GpsLocationProvider : PollingLocationProvider
    {
        Gps gps = new Gps();

        public override bool Detected
        {
            get { return gps.GetDeviceState().DeviceState != GpsServiceState.Unknown; }
        }

        protected override void OpenDevice()
        {
            gps.Open();
        }

        protected override void CloseDevice()
        {
            gps.Close();
        }

        protected override GeoLocation ReadLocation()
        {
            GpsPosition position = gps.GetPosition();
            // Null comes back when there is no position or either coordinate is invalid, so no
            // partial location is built from half a fix.
            if (position == null || !position.LatitudeValid || !position.LongitudeValid)
                return null;
            return new GeoLocation(position.Latitude, position.Longitude);
        }
    }
}
