// Stand-in for CF_GarrozoLib's GeoLocation: a plain latitude/longitude value in degrees, north and
// east positive.
namespace CF_GarrozoLib
{
    public class GeoLocation
    {
        public double Latitude;
        public double Longitude;

        public GeoLocation(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }
    }
}
