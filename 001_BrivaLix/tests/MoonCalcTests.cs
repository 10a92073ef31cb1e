/*
 * Checks MoonCalc directly: the phase for known dates, rise and set or the message used when there
 * is none, and the tropical sign. Each tropical sign covers 30 degrees of longitude, starting at
 * Aries.
 */
using System;
using BrivaLix.AstroPlanetsLib;
using Xunit;

namespace BrivaLix.Tests
{
    public class MoonCalcTests
    {
        /// <summary>
        /// One date for each of the four main phases, all in the same month.
        /// </summary>
        [Theory]
        [InlineData(2000, 1, 6, MoonPhase.New)]
        [InlineData(2000, 1, 21, MoonPhase.Full)]
        [InlineData(2000, 1, 14, MoonPhase.FirstQuarter)]
        [InlineData(2000, 1, 28, MoonPhase.LastQuarter)]
        public void BasicCalcFindsPhaseOfKnownDates(int year, int month, int day, MoonPhase phase)
        {
            Assert.Equal(phase, new MoonCalc().BasicCalc(new DateTime(year, month, day)).Phase);
        }

        [Fact]
        public void AdvancedCalcGivesRiseSetOrWhyNot()
        {
            MoonCalc calc = new MoonCalc();
            MoonInfo london = calc.BasicCalc(new DateTime(2024, 1, 1));
            // A zone offset of 0 gives times in UTC, so the expected moonrise window is given in
            // UTC.
            calc.AdvancedCalc(london, new Location(51.5074, -0.1278), 0);
            Assert.True(london.Moonrise.IsSet);
            Assert.InRange(london.Moonrise.TimeStamp, new DateTime(2024, 1, 1, 21, 30, 0), new DateTime(2024, 1, 1, 22, 15, 0));

            MoonInfo noRise = calc.BasicCalc(new DateTime(2024, 1, 3));
            calc.AdvancedCalc(noRise, new Location(51.5074, -0.1278), 0);
            Assert.False(noRise.Moonrise.IsSet);
            // When the moon does not rise on that day but does set, the rise carries a placeholder
            // time text.
            Assert.Equal("--:--:--", noRise.Moonrise.Message);
            Assert.True(noRise.Moonset.IsSet);

            MoonInfo polar = calc.BasicCalc(new DateTime(2024, 1, 5));
            calc.AdvancedCalc(polar, new Location(85, 0), 0);
            // At latitude 85 there is neither a rise nor a set, and the rise's message says why.
            Assert.Equal("Moon down all day", polar.Moonrise.Message);
            Assert.False(polar.Moonset.IsSet);
        }

        [Theory]
        [InlineData(0, ZodiacSighn.Aries)]
        [InlineData(29.99, ZodiacSighn.Aries)]
        [InlineData(30, ZodiacSighn.Taurus)]
        [InlineData(200, ZodiacSighn.Libra)]
        [InlineData(359.9, ZodiacSighn.Pisces)]
        [InlineData(-1, ZodiacSighn.Pisces)]
        [InlineData(361, ZodiacSighn.Aries)]
        public void TropicalSignIsThirtyDegreesFromAries(double longitude, ZodiacSighn sign)
        {
            Assert.Equal(sign, TropicalZodiac.GetSign(longitude));
        }
    }
}
