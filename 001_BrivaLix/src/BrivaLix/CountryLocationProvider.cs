using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using CF_GarrozoLib;

namespace BrivaLix
{
    /// <summary>
    /// Countries and the location of their capital (or of a main city of one of their time zones),
    /// by standard time offset from UTC, read from the data file shipped beside the program. Each
    /// line of the file is "name;offset in hours;latitude;longitude"; lines starting with '#' are
    /// comments.
    /// </summary>
    public class CountryLocationProvider
    {
        public const string FileName = "Countries.txt";

        class Country
        {
            public string Name;
            public TimeSpan Offset;
            public GeoLocation Location;
        }

        List<Country> countries = new List<Country>();

        public CountryLocationProvider()
        {
            string file = Path.Combine(Path.GetDirectoryName(typeof(CountryLocationProvider).Assembly.Location), FileName);
            foreach (string line in File.ReadAllLines(file))
            {
                if (line.Trim() == "" || line.StartsWith("#"))
                    continue;
                string[] f = line.Split(';');
                Country c = new Country();
                c.Name = f[0];
                c.Offset = TimeSpan.FromMinutes(Math.Round(double.Parse(f[1], CultureInfo.InvariantCulture) * 60));
                c.Location = new GeoLocation(double.Parse(f[2], CultureInfo.InvariantCulture), double.Parse(f[3], CultureInfo.InvariantCulture));
                countries.Add(c);
            }
        }

        /// <summary>
        /// The names of the countries whose standard offset is the given one, in file order.
        /// </summary>
        public List<string> GetCountries(TimeSpan gmtOffset)
        {
            List<string> names = new List<string>();
            foreach (Country c in countries)
            {
                if (c.Offset == gmtOffset)
                    names.Add(c.Name);
            }
            return names;
        }

        /// <summary>
        /// The location of the named country of that offset, or null when there is none.
        /// </summary>
        public GeoLocation GetCountryCoordinates(TimeSpan gmtOffset, string name)
        {
            foreach (Country c in countries)
            {
                if (c.Offset == gmtOffset && c.Name == name)
                    return c.Location;
            }
            return null;
        }
    }
}
