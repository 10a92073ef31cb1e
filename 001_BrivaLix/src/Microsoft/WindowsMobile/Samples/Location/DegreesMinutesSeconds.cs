using System;

namespace Microsoft.WindowsMobile.Samples.Location
{
  /// <summary>
  /// This class provides functions to convert between a decimal representation
  /// of lattitude/longitude to degrees, minutes, seconds.  It also contains a
  /// conversion to degrees, decimal minutes, which is the format used in the NMEA
  /// protocol.
  /// </summary>
  public class DegreesMinutesSeconds
  {
    private bool isPositive;
    /// <summary>
    /// True if the Lattitude/Longitude is Positive (North/East)
    /// </summary>
    public bool IsPositive
    {
      get { return isPositive; }
    }

    private uint degrees;
    /// <summary>
    /// The degrees component of the angle
    /// </summary>
    public uint Degrees
    {
      get { return degrees; }
    }

    private uint minutes;
    /// <summary>
    /// The minutes component of the angle
    /// </summary>
    public uint Minutes
    {
      get { return minutes; }
    }

    private double seconds;
    /// <summary>
    /// The seconds component of the angle
    /// </summary>
    public double Seconds
    {
      get { return seconds; }
    }

    /// <summary>
    /// A conversion from decimal degrees to degrees, minutes, seconds
    /// </summary>
    /// <param name="decimalDegrees">Decimal degrees, &#177;0-360</param>
    public DegreesMinutesSeconds(double decimalDegrees)
    {
      // Zero counts as not positive, so zero converts back to -0.0, which still compares equal to
      // 0.
      isPositive = (decimalDegrees > 0);
      // The cast truncates toward zero. For example, 59.3125 gives 59 degrees, a remainder of
      // 0.3125 * 60 = 18.75, so 18 minutes and 0.75 * 60 = 45 seconds.
      degrees = (uint)Math.Abs(decimalDegrees);  // degrees are the integer part of the decimal measure

      // minutes are the integer part of the remainder from the degrees * 60
      double rem = (Math.Abs(decimalDegrees) - Math.Abs(degrees)) * 60.0;
      minutes = (uint)rem;

      // seconds are the reminder of the remainer * 60
      seconds = (rem - (double)minutes) * 60.0;
    }

    /// <summary>
    /// Constructor using the 3 components of a measure
    /// </summary>
    /// <param name="isPositive">The sign of the measure</param>
    /// <param name="degrees">The degrees portion of the measure</param>
    /// <param name="minutes">The minutes portion of the measure</param>
    /// <param name="seconds">The seconds portion of the measure</param>
    public DegreesMinutesSeconds(bool isPositive, uint degrees, uint minutes, double seconds)
    {
      this.isPositive = isPositive;
      this.degrees = degrees;
      this.minutes = minutes;
      this.seconds = seconds;
    }
    /// <summary>
    /// Converts the measure to decimal degrees
    /// </summary>
    /// <returns>A decimal measure of Lattitude or Longitude</returns>
    public double ToDecimalDegrees()
    {
      // This reverses the split: 59 + 18/60 + 45/3600 = 59.3125, and the sign comes from
      // isPositive alone.
      double value = degrees + minutes / 60.0 + seconds / 3600.0;
      value = isPositive ? value : value * -1;
      return value;
    }

    /// <summary>
    /// Returns the measure as a formatted string
    /// </summary>
    /// <returns>A string representaion of the measure</returns>
    public override string ToString()
    {
      // The sign is not shown; read IsPositive to tell north or east from south or west.
      return degrees + "d " + minutes + "' " + seconds + "\"";
    }
  }
}
