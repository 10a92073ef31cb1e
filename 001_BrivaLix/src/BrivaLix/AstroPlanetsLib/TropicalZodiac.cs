namespace BrivaLix.AstroPlanetsLib
{
    /// <summary>
    /// The tropical zodiac: twelve signs of 30 degrees of ecliptic longitude each, Aries from 0.
    /// </summary>
    public static class TropicalZodiac
    {
        static readonly ZodiacSighn[] signs = {
            ZodiacSighn.Aries, ZodiacSighn.Taurus, ZodiacSighn.Gemini, ZodiacSighn.Cancer,
            ZodiacSighn.Leo, ZodiacSighn.Virgo, ZodiacSighn.Libra, ZodiacSighn.Scorpio,
            ZodiacSighn.Sagittarius, ZodiacSighn.Capricorn, ZodiacSighn.Aquarius, ZodiacSighn.Pisces };

        /// <summary>
        /// Longitudes outside 0..360 are taken round the circle first, so -1 is Pisces and 361 Aries.
        /// </summary>
        public static ZodiacSighn GetSign(double eclipticLongitude)
        {
            double l = eclipticLongitude % 360.0;
            if (l < 0)
                l += 360.0;
            return signs[(int)(l / 30.0) % 12];
        }
    }
}
