/*
 * Drives the location providers through position files named by the GPS_POSITION_FILE and
 * CELL_POSITION_FILE environment variables. The tests check the main screen's choice between GPS,
 * cell and stored location, the Options screen starting GPS while Main runs its message loop, and
 * the locator screen showing both readings. Coordinates appear as truncated degrees and minutes.
 * For example, 13.405 gives 0.405 × 60 = 24.3, which shows as 24'.
 */
using System;
using System.IO;
using System.Threading;
using Xunit;

namespace BrivaLix.Tests
{
    public class LocationTests : ProgramTest
    {
        [Fact]
        public void GpsProviderReportsFixChangesAndLoss()
        {
            GpsLocationProvider gps = new GpsLocationProvider();
            // No position file is named yet, so no device counts as present.
            Assert.False(gps.Detected);

            string file = PositionFile("gps.txt", "52.52 13.405");
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", file);
            // Detection follows the environment variable, so the same provider counts as present
            // as soon as the variable is set.
            Assert.True(gps.Detected);
            AutoResetEvent changed = new AutoResetEvent(false);
            gps.LocationChanged += delegate { changed.Set(); };
            gps.Start();
            // Waits up to five seconds for the provider's first fix to raise LocationChanged.
            Assert.True(changed.WaitOne(5000));
            Assert.True(gps.Available);
            Assert.Equal(52.52, gps.CurrentLocation.Latitude);
            Assert.Equal(13.405, gps.CurrentLocation.Longitude);

            // A file that no longer holds two numbers counts as a lost fix, which raises
            // LocationChanged again and clears Available.
            File.WriteAllText(file, "no fix");
            Assert.True(changed.WaitOne(5000));
            Assert.False(gps.Available);
            gps.Stop();
        }

        [Fact]
        public void MainUsesGpsThenCellThenStoredLocation()
        {
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", PositionFile("gps.txt", "52.52 13.405"));
            Environment.SetEnvironmentVariable("CELL_POSITION_FILE", PositionFile("cell.txt", "48.8566 2.3522"));
            // The stored location is the fallback, used while neither provider has reported a fix.
            File.WriteAllText(Options.FilePath, "EnableGsm=True\nLatitude=-33.8688\nLongitude=151.2093\n");
            LoadProgram();
            Assert.True(Program.GpsLocationProvider.Detected && Program.GsmLocationProvider.Detected);
            OpenWindow();
            BaseScreen main = Shown;
            // The stored location is used. -33.8688 gives 33° and 0.8688 × 60 = 52.1', so 33°52'S,
            // and 151.2093 gives 0.2093 × 60 = 12.56, truncated to 12'.
            Assert.Contains("Your location:\n33°52'S 151°12'E", Texts(main));

            Program.GsmLocationProvider.Start();
            // Once the cell provider reports, its position replaces the stored one: 48.8566 gives
            // 51' and 2.3522 gives 21'.
            Assert.True(WaitFor(() => Texts(main).Contains("Your location:\n48°51'N 2°21'E")));
            Program.GpsLocationProvider.Start();
            // Once GPS reports, it wins over the cell position.
            Assert.True(WaitFor(() => Texts(main).Contains("Your location:\n52°31'N 13°24'E")));

            Program.Options.EnableGps = false;
            // OnScreenShow picks the source again from the current options. Turning GPS off falls
            // back to the cell position, and turning cells off as well falls back to the stored
            // location.
            main.OnScreenShow();
            Assert.Contains("Your location:\n48°51'N 2°21'E", Texts(main));
            Program.Options.EnableGsm = false;
            main.OnScreenShow();
            Assert.Contains("Your location:\n33°52'S 151°12'E", Texts(main));
        }

        [Fact]
        public void GpsTickedOnOptionsDuringRunStartsAndMainUsesIt()
        {
            // GPS starts unticked, so the provider is only started by ticking it on the Options
            // screen.
            File.WriteAllText(Options.FilePath, "EnableGps=False\n");
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", PositionFile("gps.txt", "52.52 13.405"));
            bool shownOnMain = false, stoppedWhenUnticked = false;
            // Main runs its own message loop and returns only when the window closes, so the taps
            // are made from a timer tick inside that loop. Their results are kept in locals and
            // asserted after Main returns.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
            timer.Interval = 300;
            timer.Tick += delegate
            {
                timer.Stop();
                form = (Form240x320)Program.MainForm;
                BaseScreen main = Shown;
                // The tap at (60, 295) on main opens Options. The tap on row 0 (46 + 19 = 65)
                // ticks GPS, and the next tap at (60, 295) goes back to main.
                Tap(main, 60, 295);
                Tap(Shown, 100, 46 + 19);
                Tap(Shown, 60, 295);
                shownOnMain = WaitFor(() => Texts(main).Contains("Your location:\n52°31'N 13°24'E"));
                Tap(main, 60, 295);
                Tap(Shown, 100, 46 + 19);
                // Unticking GPS must stop the provider, which shows as Available being false.
                stoppedWhenUnticked = !Program.GpsLocationProvider.Available;
                Program.MainForm.Close();
            };
            timer.Start();
            Call("Main");
            timer.Dispose();

            Assert.True(shownOnMain);
            Assert.True(stoppedWhenUnticked);
        }

        [Fact]
        public void LocatorShowsGpsCoordinatesAndTheCellInUse()
        {
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", PositionFile("gps.txt", "52.52 13.405"));
            Environment.SetEnvironmentVariable("CELL_POSITION_FILE", PositionFile("cell.txt", "48.8566 2.3522"));
            File.WriteAllText(Options.FilePath, "EnableGsm=True\n");
            LoadProgram();
            // The Options screen reads whether a cell device was found from the options, not from
            // the provider.
            Program.Options.GsmDetected = Program.GsmLocationProvider.Detected;
            Program.GpsLocationProvider.Start();
            Program.GsmLocationProvider.Start();
            OpenWindow();
            Tap(Shown, 60, 295);
            // Row 5 of the options list, at 46 + 5 × 38 + 19 = 255, opens the position monitor.
            Tap(Shown, 100, 46 + 5 * 38 + 19);
            BaseScreen locator = Shown;
            Assert.IsType<ScrPosMon240x320>(locator);
            Assert.True(WaitFor(() => Texts(locator).Contains("52.52") && Texts(locator).Contains("13.405")));
            // The clock's ticks keep the cell's status and position.
            Assert.True(WaitFor(() => Texts(locator).Contains("48.8566") && Texts(locator).Contains("2.3522")));
            Assert.Contains(Program.StatusAvailableText, Texts(locator));
        }
    }
}
