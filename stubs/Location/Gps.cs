// Stand-in for the GPS device classes of Microsoft.WindowsMobile.Samples.Location that the program
// calls. The device is present when the file named by GPS_POSITION_FILE exists, and it reports a
// fix while that file holds "latitude longitude".
using Stubs;

namespace Microsoft.WindowsMobile.Samples.Location
{
    public class Gps
    {
        public const string PositionFileVariable = "GPS_POSITION_FILE";

        bool opened;

        public void Open()
        {
            opened = PositionFile.DeviceExists(PositionFileVariable);
        }

        public void Close()
        {
            opened = false;
        }

        /// <summary>
        /// Unknown without a device, On while opened and Off otherwise.
        /// </summary>
        public GpsDeviceState GetDeviceState()
        {
            if (!PositionFile.DeviceExists(PositionFileVariable))
                return new GpsDeviceState(GpsServiceState.Unknown);
            return new GpsDeviceState(opened ? GpsServiceState.On : GpsServiceState.Off);
        }

        /// <summary>
        /// The current position, which is invalid without a fix; null while the device is closed.
        /// </summary>
        public GpsPosition GetPosition()
        {
            if (!opened)
                return null;
            double[] position = PositionFile.Read(PositionFileVariable);
            GpsPosition p = new GpsPosition();
            if (position != null)
            {
                p.Latitude = position[0];
                p.Longitude = position[1];
                p.LatitudeValid = p.LongitudeValid = true;
            }
            return p;
        }
    }

    public class GpsDeviceState
    {
        GpsServiceState deviceState;

        public GpsDeviceState(GpsServiceState deviceState)
        {
            this.deviceState = deviceState;
        }

        public GpsServiceState DeviceState
        {
            get { return deviceState; }
        }
    }

    public class GpsPosition
    {
        public double Latitude;
        public double Longitude;
        public bool LatitudeValid;
        public bool LongitudeValid;
    }
}
