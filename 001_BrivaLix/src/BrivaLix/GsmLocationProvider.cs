using CF_GarrozoLib;
using CellRadio;

namespace BrivaLix
{
    /// <summary>
    /// Location of the cell tower that serves the phone, while it is known.
    /// </summary>
    public class GsmLocationProvider : PollingLocationProvider
    {
        public override bool Detected
        {
            get { return Radio.IsPresent; }
        }

        protected override GeoLocation ReadLocation()
        {
            CellTower tower = Radio.GetServingCell();
            if (tower == null)
                return null;
            return new GeoLocation(tower.Latitude, tower.Longitude);
        }
    }
}
