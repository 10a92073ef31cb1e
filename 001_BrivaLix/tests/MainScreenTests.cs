/*
 * Checks what the main screen shows for a date and place. Expected moon values come from MoonCalc
 * itself, with rise and set given in the machine's local offset. The tests also check the
 * alignment of button text in the off-screen buffer, the calendar strip's taps and the reset to
 * today, the tropical zodiac option, and a language that starts the week on Monday.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using BrivaLix.AstroPlanetsLib;
using Xunit;

namespace BrivaLix.Tests
{
    public class MainScreenTests : ProgramTest
    {
        /// <summary>
        /// What MoonCalc gives for the date at the place, with rise and set in local time.
        /// </summary>
        static MoonInfo Moon(DateTime date, double latitude, double longitude)
        {
            MoonCalc calc = new MoonCalc();
            MoonInfo mi = calc.BasicCalc(date);
            // The offset is taken for that date, so daylight saving on that day is counted the
            // same way as on the screen.
            calc.AdvancedCalc(mi, new Location(latitude, longitude), TimeZone.CurrentTimeZone.GetUtcOffset(date).TotalHours);
            return mi;
        }

        BaseScreen OpenMainAt(double latitude, double longitude, DateTime date)
        {
            LoadProgram();
            // Stores the place as the saved location that the main screen shows when no provider
            // has a fix.
            Program.Options.SetLocationFromGmtZone(latitude, longitude);
            OpenWindow();
            // Setting the calendar's date recalculates the labels for that day.
            CalendarOf(Shown).Date = date;
            return Shown;
        }

        [Fact]
        public void MainShowsMoonOfShownDateAtStoredLocation()
        {
            DateTime date = new DateTime(2024, 1, 1, 12, 0, 0);
            BaseScreen main = OpenMainAt(51.5, -0.13, date);
            MoonInfo mi = Moon(date, 51.5, -0.13);

            Assert.True(mi.Moonrise.IsSet && mi.Moonset.IsSet);
            // Gives the eight labels in the screen's order. At 51.5 the minutes are 0.5 × 60 = 30.
            // At -0.13 they are 0.13 × 60 = 7.8, truncated to 7'W.
            Assert.Equal(new[] {
                Program.TapHereText + "\n" + Program.ResetDateText,
                "Waning Gibbous",
                "Age: 19 days",
                mi.Visible + "%",
                Program.GetZodiacSighnText(mi.Zodiac),
                "Moonrise: " + mi.Moonrise.TimeStamp.ToString(Program.TimeFormat),
                "Moonset: " + mi.Moonset.TimeStamp.ToString(Program.TimeFormat),
                "Your location:\n51°30'N 0°7'W" }, Texts(main));
            Assert.Equal(new[] { "Options", "Exit" }, Controls(main).OfType<ImageButton>().Select(b => b.Text));
        }

        [Fact]
        public void ButtonTextTakesHorizontalAndVerticalAlignmentEachFromItsOwnSetting()
        {
            BaseScreen main = OpenMainAt(51.5, -0.13, new DateTime(2024, 1, 1));
            ImageButton button = Controls(main).OfType<ImageButton>().First();
            button.HorizontalAlignment = StringAlignment.Near;
            button.OnRender();

            // The text's pixels, in the button's colour, inside the button's bounds.
            Bitmap buffer = ((ScreenRenderInfo)typeof(BaseScreen).GetField("screenRenderInfo", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(main)).ScrBuffer;
            Rectangle b = button.Bounds;
            // The bounds start at the opposite edges, so the first text pixel found moves each of
            // them. If no pixel is found, left stays at b.Right and the range check fails.
            int left = b.Right, top = b.Bottom, bottom = b.Top;
            for (int x = b.Left; x < b.Right; x++)
                for (int y = b.Top; y < b.Bottom; y++)
                    if (buffer.GetPixel(x, y).R > 180)
                    {
                        left = Math.Min(left, x);
                        top = Math.Min(top, y);
                        bottom = Math.Max(bottom, y);
                    }
            // Near: at the left edge plus the text offset of 10; Center: the middle row.
            Assert.InRange(left, b.Left + 10, b.Left + 16);
            Assert.InRange((top + bottom) / 2, b.Top + b.Height / 2 - 3, b.Top + b.Height / 2 + 3);
        }

        [Fact]
        public void MainShowsCalcMessageWhenMoonDoesNotRiseAndOneDayInSingular()
        {
            DateTime date = new DateTime(2024, 1, 12);
            // At latitude 85 MoonCalc finds no moonrise on this day, so the screen shows its
            // message instead of a time.
            BaseScreen main = OpenMainAt(85, 0, date);
            MoonInfo mi = Moon(date, 85, 0);

            Assert.False(mi.Moonrise.IsSet);
            Assert.Contains("Moonrise: " + mi.Moonrise.Message, Texts(main));
            // An age of 1 uses the singular "day".
            Assert.Contains("Age: 1 day", Texts(main));
        }

        [Fact]
        public void MainShowsTropicalSignWhenOptionIsSet()
        {
            DateTime date = new DateTime(2026, 12, 15);
            BaseScreen main = OpenMainAt(0, 0, date);
            MoonInfo mi = Moon(date, 0, 0);
            ZodiacSighn tropical = TropicalZodiac.GetSign(mi.Longitude);
            // On this date the sign from MoonCalc and the tropical sign differ, so the label shows
            // which one is used.
            Assert.NotEqual(mi.Zodiac, tropical);
            Assert.Contains(Program.GetZodiacSighnText(mi.Zodiac), Texts(main));

            Program.Options.TropicalZodiac = true;
            // Going to Options and back at (60, 295) shows main again, which reads the tropical
            // option anew.
            Tap(main, 60, 295);
            Tap(Shown, 60, 295);
            Assert.Contains(Program.GetZodiacSighnText(tropical), Texts(main));
        }

        [Fact]
        public void CalendarTapMovesDateInsideWeekAndResetReturnsToToday()
        {
            BaseScreen main = OpenMainAt(51.5, -0.13, new DateTime(2024, 1, 3));
            Assert.Contains("Age: 21 days", Texts(main));

            // Friday is cell 5 of the Sunday-first strip.
            Tap(main, 46 + 5 * 21 + 8, 6 + 25 + 6);
            Assert.Equal(new DateTime(2024, 1, 5), CalendarOf(main).Date);
            // Moving two days ahead raises the age by two, from 21 to 23 days.
            Assert.Contains("Age: 23 days", Texts(main));

            // Between two cells, nothing changes.
            Tap(main, 46 + 5 * 21 + 2, 6 + 25 + 6);
            Assert.Equal(new DateTime(2024, 1, 5), CalendarOf(main).Date);

            Tap(main, 120, 66);
            // Only the date part is compared, because the calendar's date may carry a time of day.
            Assert.Equal(DateTime.Today, CalendarOf(main).Date.Date);
        }

        [Fact]
        public void MondayFirstLanguageRotatesCalendarCells()
        {
            // A FirstDayOfWeek of 1 in the language entry makes the strip start on Monday.
            System.IO.File.WriteAllText("BrivaLixLng.xml",
                "<languages><language shortcut=\"en-gb\" name=\"British\" localName=\"British\">" +
                "<add key=\"FirstDayOfWeek\" value=\"1\" /></language></languages>");
            System.IO.File.WriteAllText(Options.FilePath, "Language=en-gb\n");
            BaseScreen main = OpenMainAt(51.5, -0.13, new DateTime(2024, 1, 3));

            // Cell 0 is Monday now.
            Tap(main, 46 + 8, 6 + 25 + 6);
            // Cell 0 is now the Monday of the shown week, two days before the Wednesday that was
            // set.
            Assert.Equal(new DateTime(2024, 1, 1), CalendarOf(main).Date);
        }
    }
}
