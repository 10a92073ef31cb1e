/*
 * Splits decimal-degree angles into sign, degrees, minutes and seconds, and estimates the Moon's
 * state for a calendar date. MoonCalc.BasicCalc works from the date alone: it returns a MoonInfo
 * holding age, percent lit, phase, ecliptic latitude and longitude, and zodiac sign. AdvancedCalc
 * takes that MoonInfo, a Location and a time-zone offset, and fills in moonrise and moonset. It
 * calls rise_set, which takes three Moon positions half a day apart and interpolates them hour by
 * hour. For each hour, test_moon writes any horizon crossing into private instance fields, and
 * AdvancedCalc reads them back afterwards, so every call on one instance shares that state.
 */
using System;

namespace BrivaLix
{
    /// <summary>
    /// Holds an angle both as the raw double and as whole degrees, minutes and seconds of its
    /// absolute value, with the sign kept on its own.
    /// </summary>
    public class Coordinate
    {
        public double DoubleValue;
        public int Sign;        // -1, 0, 1
        /// <summary>
        /// Degrees, Minutes and Seconds are never negative after the double constructor; the sign
        /// lives only in Sign and DoubleValue.
        /// </summary>
        public int Degrees;
        public int Minutes;
        public int Seconds;
        //---------------------------------------------
        public Coordinate()
        {
        }
        //---------------------------------------------
        public Coordinate(double deg)
        {
            // Stores the input before its sign is stripped, so DoubleValue keeps it.
            DoubleValue = deg;
            double sgn = Math.Sign(deg);
            deg = Math.Abs(deg);    // Меняем знак после Sign
            double fd, fm, t;
            // Example: 12.5083 gives fd 12, fm 30.498, t 30, and fs = floor(29.88 + 0.5) = 30, so
            // the angle is 12°30'30".
            fd = Math.Floor(deg);
            fm = 60.0 * (deg - fd);
            t  = Math.Floor(fm);
            double fs = Math.Floor((60.0 * (fm - t)) + 0.5);
            // Rounding the seconds can reach 60, so it carries into minutes and then degrees.
            // Example: 10.99999 gives t 59 and fs = floor(59.964 + 0.5) = 60, which carries twice
            // to 11°0'0".
            if (fs == 60.0)
            {
                fs = 0;
                t++;
                if (t == 60.0)
                {
                    t = 0;
                    fd++;
                }
            }
            //--------------------------------------
            Sign    = (int)sgn;
            Degrees = (int)fd;
            Minutes = (int)t;
            Seconds = (int)fs;
        }
        //-------------------------------------------------
        public override string ToString()
        {
            // The sign is written apart, so an angle between -1 and 0 keeps it.
            string d = (Sign < 0 ? "-" : "") + Degrees;
            return String.Format("{0}°{1}'{2}\"", d, Minutes, Seconds);
        }
        //--------------------------------------
        public virtual string ToString(bool shortString)
        {
            // The short form stops at minutes; its format string has no slot for the seconds
            // argument.
            string d = (Sign < 0 ? "-" : "") + Degrees;
            if (shortString)
                return String.Format("{0}°{1}'", d, Minutes, Seconds);
            else
                return String.Format("{0}°{1}'{2}\"", d, Minutes, Seconds);
        }
    }
    //--------------------------------------------------------------
    public class Latitude : Coordinate
    {
        /// <summary>
        /// Set only by the double constructor, and only for a negative input; the parameterless
        /// constructor leaves it false (north).
        /// </summary>
        public bool South;
        //--------------------------------------------
        public Latitude()
        {
        }
        //------------------------------------------
        public Latitude(double deg)
            : base(deg)
        {
            if (Math.Sign(deg) < 0)
                South = true;
        }
        //-------------------------------------------
        public override string ToString(bool shortString)
        {
            // The hemisphere letter takes the place of a minus sign, because Degrees is unsigned.
            var s = "";
            if (shortString)
                s = String.Format("{0}°{1}'", Degrees, Minutes, Seconds);
            else
                s = String.Format("{0}°{1}'{2}\"", Degrees, Minutes, Seconds);
            if (South)
                s += "S";
            else
                s += "N";
            return s;
        }
    }
    //--------------------------------------------------------------
	public class Longitude : Coordinate
    {
        /// <summary>
        /// Set only by the double constructor for a negative input, so zero and positive values
        /// count as east.
        /// </summary>
        public bool West;
        //--------------------------------------------
        public Longitude()
        {
        }
        //------------------------------------------
        public Longitude(double deg)
            : base(deg)
        {
            if (Math.Sign(deg) < 0)
                West = true;
        }
        //-------------------------------------------
        public override string ToString(bool shortString)
        {
            // The letter W or E stands in for the sign, in the same way Latitude uses S or N.
            var s = "";
            if (shortString)
                s = String.Format("{0}°{1}'", Degrees, Minutes, Seconds);
            else
                s = String.Format("{0}°{1}'{2}\"", Degrees, Minutes, Seconds);
            if (West)
                s += "W";
            else
                s += "E";
            return s;
        }
    }
    //--------------------------------------------------------------
    public class Location
    {
        /// <summary>
        /// AdvancedCalc reads only Degrees, Minutes and the South/West flags from these parts, so
        /// Seconds has no effect on rise and set times.
        /// </summary>
        public Latitude Latitude;
        public Longitude Longitude;
        //----------------------------------------------------------
        public Location()
        {
        }
        //----------------------------------------------------------
        public Location(Latitude la, Longitude lo)
        {
            this.Latitude = la;
            this.Longitude = lo;
        }
        //----------------------------------------------------------
        public Location(double la, double lo)
        {
            this.Latitude = new Latitude(la);
            this.Longitude = new Longitude(lo);
        }
    }
    //--------------------------------------------------------------
    public class MoonLocation
    {
        public string Message = "";
        public DateTime TimeStamp;
        public Coordinate Azimuth;
        /// <summary>
        /// AdvancedCalc sets this true when it builds the entry, then clears it and sets Message
        /// when no matching crossing was found that day.
        /// </summary>
        public bool IsSet;
        //---------------------------------
        public MoonLocation() { }
        //---------------------------------
        public MoonLocation(DateTime timeStamp, Coordinate az, bool isSet)
        {
            TimeStamp = timeStamp;
            Azimuth = az;
            IsSet = isSet;
        }
    }
    //--------------------------------------------------------------
    public class MoonInfo
    {
        public DateTime TimeStamp;
        /// <summary>
        /// The time-zone offset in hours that AdvancedCalc was given; BasicCalc leaves it at zero.
        /// </summary>
        public double GMT;
        /// <summary>
        /// Days since the last new moon, in the range 0 to just under 29.53.
        /// </summary>
        public double Age;
        public double Visible;
        /// <summary>
        /// The Moon's ecliptic latitude in degrees, within ±5.1, not the observer's latitude.
        /// </summary>
        public double Latitude;
        /// <summary>
        /// Ecliptic longitude in degrees; the periodic terms can push it a few degrees below 0 or
        /// above 360.
        /// </summary>
        public double Longitude;
        public ZodiacSighn Zodiac;
        public MoonPhase Phase;
        //----------------
        public MoonLocation Moonrise = new MoonLocation();
        public MoonLocation Moonset  = new MoonLocation();
    }
    //---------------------------------------------------------

    public class MoonCalc
    {
        /// <summary>
        /// Rise_az and Set_az are azimuths in degrees that test_moon writes. PI, DR and K1 are
        /// constants filled in by the constructor.
        /// </summary>
        private double Rise_az, Set_az,
                       PI, DR, K1;
        private bool Moonrise, Moonset;
        /// <summary>
        /// Index 0 holds the hour and index 1 the minute of the crossing, in the local time of the
        /// requested zone.
        /// </summary>
        private double[] Rise_time = new double[2];
        private double[] Set_time = new double[2];
        /// <summary>
        /// Output buffer of moon(): right ascension and declination in radians, then a distance
        /// scale.
        /// </summary>
        private double[] Sky = new double[3];
        /// <summary>
        /// For RAn, Dec and VHz, index 0 is the value at the start of the current hour, 2 at its
        /// end, and 1 at its midpoint.
        /// </summary>
        private double[] RAn = new double[3];
        private double[] Dec = new double[3];
        private double[] VHz = new double[3];
        //---------------------------------------
        public MoonCalc()
        {
            PI = Math.PI;              // 3.14159
            DR = Math.PI / 180.0;      // Radian / degree
            // 1.0027379 is the number of sidereal days per solar day, so K1 is about 0.2625
            // radians of hour angle per clock hour.
            K1 = 15.0 * DR * 1.0027379;           // Earth's sidereal rotation, radian/hour
        }
        //-----------------------
        public MoonInfo BasicCalc(DateTime dt)
        {
            MoonInfo mi = new MoonInfo();
            mi.TimeStamp = dt;
            double year = dt.Year,
            month = dt.Month,
            day = dt.Day;
            // January and February count as months of the previous year. y numbers the months from
            // March = 0, so month 1 gives x = year - 1 and y = 10.
            double x = year - Math.Floor((12 - month) / 10.0);
            double y = month + 9.0;
            if (y >= 12.0)
                y -= 12.0;
            // Рассчитываем время UTC
            double k1, k2, k3, julian;
            // k1 + k2 + day + 59 counts whole days on the Julian calendar; k3 is the Gregorian
            // leap-day offset that is removed after the switch-over date.
            k1 = Math.Floor(365.25 * (x + 4712.0));
            k2 = Math.Floor(30.6 * y + 0.5);
            k3 = Math.Floor(Math.Floor((x / 100) + 49) * 0.75) - 38.0;
            julian = k1 + k2 + day + 59.0;	// days since start of Julian period
            if (julian > 2299160.0)
                julian = julian - k3;	// Gregorian calendar correction
            //-----------
            // Расчитываем возраст Луны
            double v = (julian - 2451550.1) / 29.530588853;
            v -= Math.Floor(v);
            if (v < 0.0)
                v += 1;
            //---------------
            // Расчитываем возраст в днях
            double AG = v * 29.53;  // Так как синодический месяц равен 29.53 дням

            mi.Age = AG;
            // Percent lit: 0 at new and about 100 at full. A quarter cycle gives cos 90° = 0, so
            // 50.
            // Rounded half up once: the 0.5 is added and the fraction cut.
            mi.Visible = Convert.ToInt16(Math.Floor(0.5 + 50 * (1 - Math.Cos(AG * 360.0 / 29.530588853 * PI / 180.0))));

            // Eight bands, each 29.53 / 8 ≈ 3.691 days wide, shifted by half a band so New covers
            // both ends of the cycle. Example: AG 14 falls between 12.92 and 16.61, so it is Full.
            if (AG < 1.84566)
                mi.Phase = MoonPhase.New;
            else if (AG < 5.53699)
                mi.Phase = MoonPhase.WaxingCrescent;
            else if (AG < 9.22831)
                mi.Phase = MoonPhase.FirstQuarter;
            else if (AG < 12.91963)
                mi.Phase = MoonPhase.WaxingGibbous;
            else if (AG < 16.61096)
                mi.Phase = MoonPhase.Full;
            else if (AG < 20.30228)
                mi.Phase = MoonPhase.WaningGibbous;
            else if (AG < 23.99361)
                mi.Phase = MoonPhase.LastQuarter;
            else if (AG < 27.68493)
                mi.Phase = MoonPhase.WaningCrescent;
            else
                mi.Phase = MoonPhase.New;

            // The phase is needed in radians for the longitude terms below.
            v = v * 2.0 * PI;
            // lunar phase in radian (0..2pi)

            double anm = (julian - 2451562.2) / 27.55454988;
            anm -= Math.Floor(anm);
            if (anm < 0.0)
                anm += 1.0;

            double ams = 2.0 * PI * anm;

            // Fraction of the draconic month (about 27.21 days); its sine scaled by 5.1 gives the
            // ecliptic latitude.
            anm = (julian - 2451565.2) / 27.212220817;
            anm -= Math.Floor(anm);
            if (anm < 0.0)
                anm += 1.0;
            double anv = 2.0 * PI * anm;
            double alat = 5.1 * Math.Sin(anv);

            // Fraction of the sidereal month (about 27.32 days), which gives the mean longitude as
            // a fraction of a turn.
            anm = (julian - 2451555.8) / 27.321582241;
            anm -= Math.Floor(anm);
            if (anm < 0.0)
                anm += 1.0;
            double alon = anm;

            // Mean longitude in degrees plus three periodic terms that together move it at most
            // 8.3°, so alon2 lies roughly between -8.3 and 368.3.
            double alon2 = 360.0 * alon + 6.3 * Math.Sin(ams) +
                   1.3 * Math.Sin(2.0 * v - ams) +
                   0.7 * Math.Sin(2.0 * v);

            // The boundaries are not evenly spaced, and values below 33.18 or from 348.58 up are
            // both Pisces, so the wrap past 0/360 needs no extra handling. Example: 100 falls in
            // Gemini.
            if (alon2 < +33.18)
                mi.Zodiac = ZodiacSighn.Pisces;
            else if (alon2 < +51.16)
                mi.Zodiac = ZodiacSighn.Aries;
            else if (alon2 < +93.44)
                mi.Zodiac = ZodiacSighn.Taurus;
            else if (alon2 < +119.48)
                mi.Zodiac = ZodiacSighn.Gemini;
            else if (alon2 < +135.30)
                mi.Zodiac = ZodiacSighn.Cancer;
            else if (alon2 < +173.34)
                mi.Zodiac = ZodiacSighn.Leo;
            else if (alon2 < +224.17)
                mi.Zodiac = ZodiacSighn.Virgo;
            else if (alon2 < +242.57)
                mi.Zodiac = ZodiacSighn.Libra;
            else if (alon2 < +271.26)
                mi.Zodiac = ZodiacSighn.Scorpio;
            else if (alon2 < +302.49)
                mi.Zodiac = ZodiacSighn.Sagittarius;
            else if (alon2 < +311.72)
                mi.Zodiac = ZodiacSighn.Capricorn;
            else if (alon2 < +348.58)
                mi.Zodiac = ZodiacSighn.Aquarius;
            else
                mi.Zodiac = ZodiacSighn.Pisces;
            mi.Latitude = alat;
            mi.Longitude = alon2;

            //---------------------------------
            return mi;
        }
        //---------------------
        public void AdvancedCalc(MoonInfo mi, Location location, double timeZoneGMT)
        {
            // Any exception is swallowed, leaving mi with whatever fields were set before the
            // failure.
            try
            {
                mi.GMT = timeZoneGMT;

                // Only whole degrees and minutes are taken; seconds are dropped.
                int lad = location.Latitude.Degrees,
                    lam = location.Latitude.Minutes;
                bool lad_is_south = location.Latitude.South;
                //---------------------------------------
                int lod = location.Longitude.Degrees,
                    low = location.Longitude.Minutes;
                bool lod_is_west = location.Longitude.West;
                //---------------------------------------
                int yy = mi.TimeStamp.Year,
                    mm = mi.TimeStamp.Month,
                    dd = mi.TimeStamp.Day;
                //---------------------------------------
                if ((lad < 0) || (lam >= 90) ||
                    (lam < 0) || (lam >= 60) ||
                    (lod < 0) || (lod > 180) ||
                    (low < 0) || (low >= 60))
                {
                    Console.WriteLine("Press <ENTER> to quit");
                    Console.ReadLine();
                    return;
                }
                //------------
                double lat = lad + (lam / 60.0),
                       lot = lod + (low / 60.0);
                if (lad_is_south)
                    lat = -lat;
                if (lod_is_west)
                    lot = -lot;
                //------------------
                rise_set(mi.TimeStamp, lat, lot, timeZoneGMT);
                string rt,
                       ra,
                       st,
                       sa;
                //---------------
                rt = Convert.ToString(Rise_time[0]) + ":" + Convert.ToString(Rise_time[1]);
                ra = ", az = " + Rise_az.ToString("G") + "°";
                //---------------
                st = Convert.ToString(Set_time[0]) + ":" + Convert.ToString(Set_time[1]);
                sa = ", az = " + Set_az.ToString("G") + "°";
                //---------------

                if ((int)Rise_time[0] == 24)
                {
                    Rise_time[0] = 23;
                    Rise_time[1] = 59;
                }
                if ((int)Set_time[0] == 24)
                {
                    Set_time[0] = 23;
                    Set_time[1] = 59;
                }
                //---------------
                mi.Moonrise = new MoonLocation(
                    new DateTime(mi.TimeStamp.Date.Year, mi.TimeStamp.Date.Month, mi.TimeStamp.Date.Day, (int)Rise_time[0], (int)Rise_time[1], 0), 
                    new Coordinate(Rise_az), true);
                mi.Moonset = new MoonLocation(
                    new DateTime(mi.TimeStamp.Date.Year, mi.TimeStamp.Date.Month, mi.TimeStamp.Date.Day, (int)Set_time[0], (int)Set_time[1], 0),
                    new Coordinate(Set_az), true);
                //---------------
                if (!Moonrise && !Moonset)
                {
                    if (VHz[2] < 0)
                    {
                        mi.Moonrise.Message = "Moon down all day";
                        mi.Moonset.Message  = "Moon down all day";
                        mi.Moonrise.IsSet = false;
                        mi.Moonset.IsSet  = false;
                    }
                    else
                    {
                        mi.Moonrise.Message = "Moon up all day";
                        mi.Moonset.Message  = "Moon up all day";
                        mi.Moonrise.IsSet = false;
                        mi.Moonset.IsSet  = false;
                    }
                }
                else
                {
                    // Only one of the two events happened that day.
                    if (!Moonrise)
                    {
                        mi.Moonrise.IsSet = false;
                        mi.Moonrise.Message = "--:--:--";
                    }
                    if (!Moonset)
                    {
                        mi.Moonset.IsSet = false;
                        mi.Moonset.Message = "--:--:--";
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Unlike Math.Sign, this returns 0 for NaN instead of throwing, because both comparisons
        /// are false.
        /// </summary>
        private int sgn(double x)
        {
            int result;

            if (x > 0)
                result = 1;
            else if (x < 0)
                result = -1;
            else
                result = 0;
            return result;
        }

        /// <summary>
        /// Local sidereal time in radians. lon is in turns, jd in days since the 2000 epoch, and z
        /// is the zone in days; 86636.6 is 86400 × 1.0027379 sidereal seconds per day. The sum in
        /// seconds is reduced to a fraction of a day and scaled to a full turn.
        /// </summary>
        private double lst(double lon, double jd, double z)
        {
            double t;

            t = 24110.5 + 8640184.813 * jd / 36525 + 86636.6 * z + 86400 * lon;
            t = t / 86400;
            t = t - Math.Floor(t);
            return t * 360.0 * DR;
        }

        /// <summary>
        /// Quadratic through f0 at p = 0, f1 at p = 0.5 and f2 at p = 1. Example: p = 1 gives f0 +
        /// 2a + b = f2. rise_set's samples are half a day apart, so p spans one day.
        /// </summary>
        private double interpolate(double f0, double f1, double f2, double p)
        {
            double a, b;

            a = f1 - f0;
            b = f2 - f1 - a;
            return f0 + p * (2.0 * a + b * (2.0 * p - 1.0));
        }

        /// <summary>
        /// Julian Day at 0h, so the result ends in .5. Dates from 1583 on get the Gregorian
        /// correction s2. Example: 2000-01-01 gives y 1999, im 13, s2 -13, and 2451544.5.
        /// </summary>
        private double julian_day(DateTime dt)
        {
            double jdate, s1, s2;
            int y;
            int im;
            bool ig;
            y = dt.Year;
            im = dt.Month;
            ig = y >= 1583;
            if (im == 1 || im == 2)
            {
                y = y - 1;
                im = im + 12;
            }
            s1 = Math.Floor(y / 100.0);
            if (ig)
                s2 = 2 - s1 + Math.Floor(s1 / 4.0);
            else
                s2 = 0.0;
            jdate = Math.Floor(365.25 * (y + 4716)) + Math.Floor(30.6001 * (im + 1)) + dt.Day +
                s2 - 1524.5;
            return jdate;
        }

        /// <summary>
        /// Low-precision lunar series. Each mean argument is a linear function of days since the
        /// epoch, kept as a fraction of a turn and then turned into radians.
        /// </summary>
        private void moon(double jd, double[] Sky)
        {
            double l1, l, lm, m, n, th;

            l1 = 0.606434 + 0.03660110129 * jd;
            l = 0.374897 + 0.03629164709 * jd;
            lm = 0.259091 + 0.03674819520 * jd;
            m = 0.827362 + 0.03386319198 * jd;
            n = 0.347343 - 0.00014709391 * jd;
            th = 0.993126 + 0.0027377785 * jd;
            //-------------------------------
            l1 -= Math.Floor(l1);
            l -= Math.Floor(l);
            lm -= Math.Floor(lm);
            m -= Math.Floor(m);
            n -= Math.Floor(n);
            th -= Math.Floor(th);
            //-------------------------------
            l1 = l1 * 2 * PI;
            l = l * 2 * PI;
            lm = lm * 2 * PI;
            m = m * 2 * PI;
            n = n * 2 * PI;
            th = th * 2 * PI;
            double gb = 0.39558 * Math.Sin(lm + n);
            gb += 0.08200 * Math.Sin(lm);
            gb += 0.03257 * Math.Sin(l - lm - n);
            gb += 0.01092 * Math.Sin(l + lm + n);
            gb += 0.00666 * Math.Sin(l - lm);
            gb -= 0.00644 * Math.Sin(l + lm - 2 * m + n);
            gb -= 0.00331 * Math.Sin(lm - 2 * m + n);
            gb -= 0.00304 * Math.Sin(lm - 2 * m);
            gb -= 0.00240 * Math.Sin(l - lm - 2 * m - n);
            gb += 0.00226 * Math.Sin(l + lm);
            gb -= 0.00108 * Math.Sin(l + lm - 2 * m);
            gb -= 0.00079 * Math.Sin(lm - n);
            gb += 0.00078 * Math.Sin(lm + 2 * m + n);

            double hz = 1 - 0.10828 * Math.Cos(l);
            hz -= 0.01880 * Math.Cos(l - 2 * m);
            hz -= 0.01479 * Math.Cos(2 * m);
            hz += 0.00181 * Math.Cos(2 * l - 2 * m);
            hz -= 0.00147 * Math.Cos(2 * l);
            hz -= 0.00105 * Math.Cos(2 * m - th);
            hz -= 0.00075 * Math.Cos(l - 2 * m + th);

            double md = 0.10478 * Math.Sin(l);
            md -= 0.04105 * Math.Sin(2 * lm + 2 * n);
            md -= 0.02130 * Math.Sin(l - 2 * m);
            md -= 0.01779 * Math.Sin(2 * lm + n);
            md += 0.01774 * Math.Sin(n);
            md += 0.00987 * Math.Sin(2 * m);
            md -= 0.00338 * Math.Sin(l - 2 * lm - 2 * n);
            md -= 0.00309 * Math.Sin(th);
            md -= 0.00190 * Math.Sin(2 * lm);
            md -= 0.00144 * Math.Sin(l + n);
            md -= 0.00144 * Math.Sin(l - 2 * lm - n);
            md -= 0.00113 * Math.Sin(l + 2 * lm + 2 * n);
            md -= 0.00094 * Math.Sin(l - 2 * m + th);
            md -= 0.00092 * Math.Sin(2 * l - 2 * m);

            // Math.Atan(x / Math.Sqrt(1 - x * x)) is the arcsine of x. The right ascension is the
            // mean longitude l1 plus the arcsine of md / sqrt(hz - gb²).
            double sin_alpha = md / Math.Sqrt(hz - gb * gb);
            Sky[0] = l1 + Math.Atan(sin_alpha / Math.Sqrt(1 - sin_alpha * sin_alpha));

            sin_alpha = gb / Math.Sqrt(hz);
            Sky[1] = Math.Atan(sin_alpha / Math.Sqrt(1 - sin_alpha * sin_alpha));

            // Scales a constant by sqrt(hz); test_moon uses this value through its plx argument to
            // set the horizon threshold.
            Sky[2] = 60.40974 * Math.Sqrt(hz);
        }

        /// <summary>
        /// Checks hour k of the day for a horizon crossing. The start-of-hour values must already
        /// be in RAn[0], Dec[0] and, for k &gt; 0, VHz[0].
        /// </summary>
        private double test_moon(int k, double zone, double t0, double lat, double plx)
        {
            double[] a = new double[3];
            double b, c, d, e, f, g, h, i, j, l, p, r, s, t;

            // Keeps right ascension increasing across the 2π wrap, so the hour angles below do not
            // jump.
            if (RAn[2] < RAn[0])
                RAn[2] = RAn[2] + 2.0 * PI;
            // Hour angle is sidereal time minus right ascension, plus K1 for each hour elapsed;
            // a[2] is one hour after a[0].
            a[0] = t0 - RAn[0] + k * K1;
            a[2] = t0 - RAn[2] + k * K1 + K1;
            a[1] = (a[2] + a[0]) / 2.0;
            Dec[1] = (Dec[2] + Dec[0]) / 2.0;
            // VHz is sin(lat)·sin(dec) + cos(lat)·cos(dec)·cos(H) − h. That is the sine of the
            // altitude minus h, so it is zero when the Moon is on the horizon as defined by plx.
            g = Math.Sin(DR * lat);
            d = Math.Cos(DR * lat);
            h = Math.Cos(DR * (90.567 - 41.685 / plx));
            // Only the first hour computes its start value; rise_set copies VHz[2] into VHz[0] for
            // every later hour.
            if (k <= 0)
                VHz[0] = g * Math.Sin(Dec[0]) + d * Math.Cos(Dec[0]) * Math.Cos(a[0]) - h;
            VHz[2] = g * Math.Sin(Dec[2]) + d * Math.Cos(Dec[2]) * Math.Cos(a[2]) - h;
            // The same sign at both ends means no crossing this hour; a zero at either end also
            // counts only when the signs differ.
            if (sgn(VHz[0]) == sgn(VHz[2]))
                return VHz[2];

            VHz[1] = g * Math.Sin(Dec[1]) + d * Math.Cos(Dec[1]) * Math.Cos(a[1]) - h;
            // Coefficients of V(f) = b·f² + c·f + VHz[0] through the three samples at f = 0, 0.5
            // and 1; e is the discriminant.
            b = 2.0 * VHz[2] - 4.0 * VHz[1] + 2.0 * VHz[0];
            c = 4.0 * VHz[1] - 3.0 * VHz[0] - VHz[2];
            e = c * c - 4.0 * b * VHz[0];
            if (e < 0)
                return VHz[2];
            e = Math.Sqrt(e);
            // Takes the root that falls inside the hour, or else the other root.
            f = (-c + e) / (2.0 * b);
            if (f > 1.0 || f < 0.0)
                f = (-c - e) / (2.0 * b);
            // Adding 1/120 hour (30 s) makes the truncation to whole minutes round to the nearest
            // minute. Example: k = 5, f = 0.4 gives l = 5.4083, so 05:24.
            l = k + f + 1.0 / 120.0;
            i = Math.Floor(l);
            j = Math.Floor((l - i) * 60.0);

            // Hour angle at the crossing. The atan2 gives the azimuth measured from north through
            // east, shifted to 0–360°.
            r = a[0] + f * (a[2] - a[0]);
            s = -Math.Cos(Dec[1]) * Math.Sin(r);
            t = d * Math.Sin(Dec[1]) - g * Math.Cos(Dec[1]) * Math.Cos(r);
            p = Math.Atan2(s, t) / DR;     // Азимут восхода/захода Луны
            if (p < 0)
                p += 360.0;
            // A change from negative to positive is a rise, and the reverse is a set; a second
            // event of the same kind in one day overwrites the first.
            if ((VHz[0] < 0.0) && (VHz[2] > 0.0))
            {
                Rise_time[0] = i;
                Rise_time[1] = j;
                Rise_az = p;
                Moonrise = true;
            }
            if ((VHz[0] > 0.0) && (VHz[2] < 0.0))
            {
                Set_time[0] = i;
                Set_time[1] = j;
                Set_az = p;
                Moonset = true;
            }
            return VHz[2];
        }
        //----------------------
        private double getTimezoneOffset(DateTime dt)
        {
            DateTime date = dt.Date;
            TimeZone curTZ = TimeZone.CurrentTimeZone;
            TimeSpan offset = curTZ.GetUtcOffset(date);
            Console.WriteLine("GMT: {0} ", offset.TotalHours - 1);
            return offset.TotalHours - 1;
        }
        //-------------------
        private void rise_set(DateTime dt, double lat, double lon, double timeZoneGMT)
        {
            int i, j, k;
            double zone, t0, jd, ff, rada;
            double[][] RADecDist = new double[3][];

            for (i = 0; i < 3; i++)
            {
                RADecDist[i] = new double[3];           // RA, Dec, Dist
                for (j = 0; j < 3; j++)
                    RADecDist[i][j] = 0.0;
            }

            lon = lon / 360;            // Лон. сдвиг, в полных долготах
            // The zone sign is flipped so that adding ff to jd moves local midnight to the
            // matching universal time.
            zone = -timeZoneGMT;    // Часовой пояс
            ff = zone / 24.0;           // Часовой пояс в сутках
            // Days since the 2000 epoch at 0h of the date; for 2000-01-01 this is -0.5.
            jd = julian_day(dt) - 2451545.0;
            t0 = lst(lon, jd, ff);      // Местное звездное время
            //-------------------------------
            jd = jd + ff;
            //-------------------------------
            for (k = 0; k < 3; k++)
            {
                moon(jd, Sky);                          // Расчет координат Луны
                RADecDist[k][0] = Sky[0];
                RADecDist[k][1] = Sky[1];
                RADecDist[k][2] = Sky[2];
                jd = jd + 0.5;
            }
            // Adds 2π where right ascension wrapped past zero between samples, so the
            // interpolation stays smooth.
            if (RADecDist[1][0] <= RADecDist[0][0])
                RADecDist[1][0] = RADecDist[1][0] + 2.0 * PI;
            if (RADecDist[2][0] <= RADecDist[1][0])
                RADecDist[2][0] = RADecDist[2][0] + 2.0 * PI;
            RAn[0] = RADecDist[0][0];
            Dec[0] = RADecDist[0][1];

            // Cleared on every call; Rise_time, Set_time and the azimuths are not cleared.
            Moonrise = false;
            Moonset = false;

            // Each step interpolates the position at the end of hour k, checks that hour, then
            // moves the end values to the start slots for the next hour.
            for (k = 0; k < 24; k++)
            {
                rada = (k + 1.0) / 24.0;
                RAn[2] = interpolate(RADecDist[0][0], RADecDist[1][0], RADecDist[2][0], rada);
                Dec[2] = interpolate(RADecDist[0][1], RADecDist[1][1], RADecDist[2][1], rada);
                // The midday distance sample is passed as plx and used for the whole day.
                test_moon(k, zone, t0, lat, RADecDist[1][2]);
                //--------------------
                RAn[0] = RAn[2];
                Dec[0] = Dec[2];
                VHz[0] = VHz[2];
            }
        }
    }
}
