// Shared by the GPS and cell radio stand-ins: the device's current position is read from a text
// file named by an environment variable, holding "latitude longitude" in degrees (for example
// "52.52 13.405"). No variable or no file means no device; a file without two numbers means a
// device without a position.
using System;
using System.Globalization;
using System.IO;

namespace Stubs
{
    internal static class PositionFile
    {
        public static bool DeviceExists(string variable)
        {
            string file = Environment.GetEnvironmentVariable(variable);
            return !string.IsNullOrEmpty(file) && File.Exists(file);
        }

        /// <summary>
        /// The position as { latitude, longitude }, or null when there is none.
        /// </summary>
        public static double[] Read(string variable)
        {
            if (!DeviceExists(variable))
                return null;
            try
            {
                string[] parts = File.ReadAllText(Environment.GetEnvironmentVariable(variable))
                    .Split(new char[] { ' ', '\t', '\r', '\n', ',' }, StringSplitOptions.RemoveEmptyEntries);
                return new double[] {
                    double.Parse(parts[0], CultureInfo.InvariantCulture),
                    double.Parse(parts[1], CultureInfo.InvariantCulture) };
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
