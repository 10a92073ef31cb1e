/*
 * Covers the Options screen and the settings behind it. Taps toggle rows and open sub-screens,
 * settings go to and come back from the file with file-only and unparsable values, and the country
 * data follows GMT offsets. Row taps aim at the middle of a row, 46 + k × 38 + 19 for row k. The
 * tap at (60, 295) is the left bottom button, which moves between main and Options.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace BrivaLix.Tests
{
    public class OptionsTests : ProgramTest
    {
        [Fact]
        public void OptionsScreenTogglesItsCheckBoxesAndGoesBack()
        {
            LoadProgram();
            OpenWindow();
            Tap(Shown, 60, 295);
            BaseScreen options = Shown;
            Assert.IsType<ScrOptions240x320>(options);

            // Row 2 (46 + 76 + 19 = 141) is the tropical zodiac checkbox. Each tap flips it.
            Tap(options, 100, 46 + 2 * 38 + 19);
            Assert.True(Program.Options.TropicalZodiac);
            Tap(options, 100, 46 + 2 * 38 + 19);
            Assert.False(Program.Options.TropicalZodiac);

            // No GPS device: its row is disabled and keeps the setting.
            Tap(options, 100, 46 + 19);
            Assert.True(Program.Options.EnableGps);

            Tap(options, 60, 295);
            Assert.IsType<ScrMain240x320>(Shown);
        }

        [Fact]
        public void TapBelowTheLastRowLeavesTheRowTappedBeforeAlone()
        {
            LoadProgram();
            OpenWindow();
            Tap(Shown, 60, 295);
            BaseScreen options = Shown;
            // Rows of 20 px leave the list's lower part empty.
            Controls(options).OfType<ListBox>().Single().ItemHeight = 20;

            // With 20 px rows, 46 + 2 × 20 + 10 = 96 is the middle of row 2.
            Tap(options, 100, 46 + 2 * 20 + 10);
            Assert.True(Program.Options.TropicalZodiac);
            // A release below the last row must not act on the row chosen before.
            Tap(options, 100, 250);
            Assert.True(Program.Options.TropicalZodiac);
        }

        [Fact]
        public void ClosedWindowsOptionsScreenNoLongerFollowsTheOptions()
        {
            LoadProgram();
            OpenWindow();
            form.Dispose();
            form = null;
            // The test passes when changing an option raises no exception after the window and its
            // screens are disposed.
            Program.Options.EnableGps = !Program.Options.EnableGps;
        }

        [Fact]
        public void SettingsAreSavedAndLoadedWithFileOnlyValues()
        {
            Options options = new Options();
            int changes = 0;
            options.OptionsChanged += delegate { changes++; };
            // Four change events are expected. The repeated TropicalZodiac value and the latitude
            // and longitude pair each count once, since EnableGps and Country also change.
            options.TropicalZodiac = true;
            options.TropicalZodiac = true;
            options.EnableGps = false;
            options.Country = "Ghana";
            options.SetLocationFromGmtZone(5.6037, -0.187);
            Assert.Equal(4, changes);
            options.Save();
            // LockGsm and Language are only set through the file. EnableGsm and Latitude get
            // values that cannot be read as a bool or a finite number.
            File.AppendAllText(Options.FilePath, "LockGsm=True\nLanguage=de\nEnableGsm=perhaps\nLatitude=1e999\n");

            Options loaded = new Options();
            Assert.True(loaded.TropicalZodiac);
            Assert.False(loaded.EnableGps);
            // The unreadable value leaves EnableGsm false.
            Assert.False(loaded.EnableGsm);
            Assert.True(loaded.LockGsm);
            Assert.Equal("de", loaded.Language);
            Assert.Equal("Ghana", loaded.Country);
            // The out-of-range latitude comes after the saved one, and the saved value is kept.
            Assert.Equal(5.6037, loaded.Latitude);
            Assert.Equal(-0.187, loaded.Longitude);
        }

        [Fact]
        public void CountriesScreenListsZoneAndPickingOneSetsLocationUsedByMain()
        {
            LoadProgram();
            OpenWindow();
            Tap(Shown, 60, 295);
            // Row 4 (46 + 171 = 217) opens the countries screen, and by the next assertion GPS is
            // off.
            Tap(Shown, 100, 46 + 4 * 38 + 19);
            BaseScreen countries = Shown;
            Assert.IsType<ScrCountryList240x320>(countries);
            Assert.False(Program.Options.EnableGps);

            string first = Program.CountryLocationProvider.GetCountries(Program.GetGMTOffset()).First();
            CF_GarrozoLib.GeoLocation place = Program.CountryLocationProvider.GetCountryCoordinates(Program.GetGMTOffset(), first);
            // Picking the first listed country stores its name and coordinates and returns to
            // Options.
            Tap(countries, 100, 46 + 23);
            Assert.Equal(first, Program.Options.Country);
            Assert.Equal(place.Latitude, Program.Options.Latitude);
            Assert.Equal(place.Longitude, Program.Options.Longitude);
            Assert.IsType<ScrOptions240x320>(Shown);

            Tap(Shown, 60, 295);
            Location used = new Location(place.Latitude, place.Longitude);
            // Main formats the stored place the same way Location's ToString(true) does.
            Assert.Contains("Your location:\n" + used.Latitude.ToString(true) + " " + used.Longitude.ToString(true), Texts(Shown));
        }

        [Fact]
        public void CountryDataMatchesStandardOffsets()
        {
            CountryLocationProvider provider = new CountryLocationProvider();
            // Offsets that are not whole hours, such as +5:30 and +5:45, have their own lists.
            Assert.Equal(new[] { "India", "Sri Lanka" }, provider.GetCountries(TimeSpan.FromHours(5.5)));
            Assert.Contains("United Kingdom", provider.GetCountries(TimeSpan.Zero));
            Assert.DoesNotContain("Germany", provider.GetCountries(TimeSpan.Zero));
            Assert.Equal(new[] { "Nepal" }, provider.GetCountries(new TimeSpan(5, 45, 0)));
            Assert.Equal(52.52, provider.GetCountryCoordinates(TimeSpan.FromHours(1), "Germany").Latitude);
            // A country asked for under an offset it does not have gives null.
            Assert.Null(provider.GetCountryCoordinates(TimeSpan.Zero, "Germany"));
        }

        [Fact]
        public void AboutAndSupportOpenFromOptionsAndGoBack()
        {
            LoadProgram();
            OpenWindow();
            Tap(Shown, 60, 295);
            BaseScreen options = Shown;
            // Pressing at 250 and releasing at 150 drags the list by 100 px, which brings the
            // Support and About rows under the next taps.
            Mouse(options, "OnMouseDown", 100, 250);
            Mouse(options, "OnMouseMove", 100, 150);
            Mouse(options, "OnMouseUp", 100, 150);

            Tap(options, 100, 213);
            Assert.IsType<ScrSupport240x320>(Shown);
            Tap(Shown, 60, 295);
            Assert.Same(options, Shown);

            Tap(options, 100, 251);
            Assert.IsType<ScrAbout240x320>(Shown);
            // The site link: the browser cannot start here, and that fails quietly.
            Tap(Shown, 100, 56 + 50);
            Assert.IsType<ScrAbout240x320>(Shown);
            Tap(Shown, 60, 295);
            Assert.Same(options, Shown);
        }
    }
}
