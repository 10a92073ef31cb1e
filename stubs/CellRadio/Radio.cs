// Stand-in for the phone's cell radio and the look-up of the serving cell tower's position. The
// radio is present when the file named by CELL_POSITION_FILE exists, and the serving tower is
// located while that file holds "latitude longitude".
using Stubs;

namespace CellRadio
{
    public static class Radio
    {
        public const string PositionFileVariable = "CELL_POSITION_FILE";

        public static bool IsPresent
        {
            get { return PositionFile.DeviceExists(PositionFileVariable); }
        }

        /// <summary>
        /// The serving tower, or null when there is no radio or its position is not known.
        /// </summary>
        public static CellTower GetServingCell()
        {
            double[] position = PositionFile.Read(PositionFileVariable);
            if (position == null)
                return null;
            return new CellTower(position[0], position[1]);
        }
    }

    public class CellTower
    {
        public readonly double Latitude;
        public readonly double Longitude;

        public CellTower(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }
    }
}
