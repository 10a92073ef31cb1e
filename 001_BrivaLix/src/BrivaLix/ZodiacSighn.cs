/*
 * Twelve zodiac signs numbered 1 to 12 starting at Pisces; zero is Unknown, the enum default.
 */
namespace BrivaLix
{
    public enum ZodiacSighn
    {
        Unknown = 0,
        Pisces = 1,
        Aries = 2,
        Taurus = 3,
        Gemini = 4,
        Cancer = 5,
        Leo = 6,
        Virgo = 7,
        Libra = 8,
        Scorpio = 9,
        Sagittarius = 10,
        Capricorn = 11,
        Aquarius = 12
    }
}
