using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace BrivaLix
{
    /// <summary>
    /// The program's settings, read from the settings file beside the program when created and
    /// written back by Save. The file holds one "Name=Value" line per setting; a missing file,
    /// line or unreadable value keeps the default. LockGsm, LogMessages and Language have no
    /// screen: they are set in the file only. OptionsChanged is raised whenever a value changes.
    /// </summary>
    public class Options
    {
        public const string FileName = "BrivaLix.settings";

        bool enableGps = true;
        bool enableGsm = false;
        bool lockGsm = false;
        bool gpsDetected = false;
        bool gsmDetected = false;
        bool tropicalZodiac = false;
        bool use24hTimeFormat = false;
        bool logMessages = false;
        string language = "";
        string country = "";
        double latitude = 0;
        double longitude = 0;

        public event EventHandler OptionsChanged;

        public Options()
        {
            Load();
        }

        /// <summary>
        /// The settings file in the program's folder.
        /// </summary>
        public static string FilePath
        {
            get { return Path.Combine(Path.GetDirectoryName(typeof(Options).Assembly.Location), FileName); }
        }

        public bool EnableGps { get { return enableGps; } set { Set(ref enableGps, value); } }
        public bool EnableGsm { get { return enableGsm; } set { Set(ref enableGsm, value); } }
        public bool LockGsm { get { return lockGsm; } set { Set(ref lockGsm, value); } }
        /// <summary>
        /// Found at start from the providers; not kept in the file.
        /// </summary>
        public bool GpsDetected { get { return gpsDetected; } set { Set(ref gpsDetected, value); } }
        public bool GsmDetected { get { return gsmDetected; } set { Set(ref gsmDetected, value); } }
        public bool TropicalZodiac { get { return tropicalZodiac; } set { Set(ref tropicalZodiac, value); } }
        public bool Use24hTimeFormat { get { return use24hTimeFormat; } set { Set(ref use24hTimeFormat, value); } }
        public bool LogMessages { get { return logMessages; } set { Set(ref logMessages, value); } }
        public string Language { get { return language; } set { Set(ref language, value); } }
        public string Country { get { return country; } set { Set(ref country, value); } }

        /// <summary>
        /// The location used when no provider has one, in degrees (north and east positive).
        /// </summary>
        public double Latitude { get { return latitude; } }
        public double Longitude { get { return longitude; } }

        /// <summary>
        /// Keeps the location of a place chosen by time zone.
        /// </summary>
        public void SetLocationFromGmtZone(double lat, double lon)
        {
            if (latitude != lat || longitude != lon)
            {
                latitude = lat;
                longitude = lon;
                OnOptionsChanged();
            }
        }

        void Set<T>(ref T field, T value)
        {
            if (!EqualityComparer<T>.Default.Equals(field, value))
            {
                field = value;
                OnOptionsChanged();
            }
        }

        void OnOptionsChanged()
        {
            if (OptionsChanged != null)
                OptionsChanged(this, new EventArgs());
        }

        void Load()
        {
            if (!File.Exists(FilePath))
                return;
            foreach (string line in File.ReadAllLines(FilePath))
            {
                int eq = line.IndexOf('=');
                if (eq < 0)
                    continue;
                string value = line.Substring(eq + 1).Trim();
                try
                {
                    switch (line.Substring(0, eq).Trim())
                    {
                        case "EnableGps": enableGps = bool.Parse(value); break;
                        case "EnableGsm": enableGsm = bool.Parse(value); break;
                        case "LockGsm": lockGsm = bool.Parse(value); break;
                        case "TropicalZodiac": tropicalZodiac = bool.Parse(value); break;
                        case "Use24hTimeFormat": use24hTimeFormat = bool.Parse(value); break;
                        case "LogMessages": logMessages = bool.Parse(value); break;
                        case "Language": language = value; break;
                        case "Country": country = value; break;
                        case "Latitude": latitude = double.Parse(value, CultureInfo.InvariantCulture); break;
                        case "Longitude": longitude = double.Parse(value, CultureInfo.InvariantCulture); break;
                    }
                }
                catch (Exception e) when (e is FormatException || e is OverflowException)
                {
                    SystemLog.Warning("Settings: unreadable line " + line);
                }
            }
        }

        public void Save()
        {
            File.WriteAllLines(FilePath, new string[] {
                "EnableGps=" + enableGps,
                "EnableGsm=" + enableGsm,
                "LockGsm=" + lockGsm,
                "TropicalZodiac=" + tropicalZodiac,
                "Use24hTimeFormat=" + use24hTimeFormat,
                "LogMessages=" + logMessages,
                "Language=" + language,
                "Country=" + country,
                "Latitude=" + latitude.ToString("R", CultureInfo.InvariantCulture),
                "Longitude=" + longitude.ToString("R", CultureInfo.InvariantCulture) });
        }
    }
}
