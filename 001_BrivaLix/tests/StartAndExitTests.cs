/*
 * Checks that Main starts on the main screen for today and that exiting stops the GPS provider,
 * saves options and logs. A Windows Forms timer, started before the blocking Call("Main"), fires
 * inside the message loop. Its tick inspects the screen, waits for GPS, then taps to exit so Main
 * returns and the asserts run. The second test checks that the animation engine runs again after
 * Stop and a new Start.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Xunit;

namespace BrivaLix.Tests
{
    public class StartAndExitTests : ProgramTest
    {
        [Fact]
        public void StartsOnMainForTodayAndExitStopsProvidersSavesAndLogs()
        {
            // LogMessages makes the log file exist; TropicalZodiac is checked in the saved file
            // after exit.
            File.WriteAllText(Options.FilePath, "LogMessages=True\nTropicalZodiac=True\n");
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", PositionFile("start-gps.txt", "10 20"));
            string shown = null;
            DateTime shownDate = DateTime.MinValue;
            bool gpsRan = false;
            Timer timer = new Timer();
            timer.Interval = 300;
            timer.Tick += delegate
            {
                // Stopped first so the tick body runs only once.
                timer.Stop();
                BaseScreen main = ((ScreenStack)Program.MainForm.Controls[0]).CurrentScreen;
                shown = main.GetType().Name;
                shownDate = CalendarOf(main).Date;
                gpsRan = WaitFor(() => Program.GpsLocationProvider.Available);
                // Exit, as the message loop delivers a tap: the loop must see the close itself.
                Mouse(main, "OnMouseDown", 180, 295);
                Mouse(main, "OnMouseUp", 180, 295);
            };
            timer.Start();
            Call("Main");
            timer.Dispose();

            Assert.Equal("ScrMain240x320", shown);
            Assert.Equal(DateTime.Today, shownDate.Date);
            Assert.True(gpsRan);
            // Exit must have stopped the provider that was available before.
            Assert.False(Program.GpsLocationProvider.Available);
            Assert.Contains("TropicalZodiac=True", File.ReadAllLines(Options.FilePath));
            string log = File.ReadAllText(Path.Combine(Folder, FileMessageLogWriter.FileName));
            Assert.Contains("Info " + Program.ProgramTitle + " started.", log);
            Assert.Contains("Info " + Program.ProgramTitle + " stopped.", log);
            Assert.DoesNotContain("Exception", log);
        }

        class CountingAnimation : AnimationBase
        {
            public int Runs;

            public CountingAnimation() : base("counting", null)
            {
            }

            public override void Run(long tics)
            {
                Runs++;
            }
        }

        [Fact]
        public void AnimationEngineRunsAgainWhenStartedAfterStop()
        {
            AnimationEngine engine = new AnimationEngine();
            CountingAnimation animation = new CountingAnimation();
            engine.AddAnimation(animation);
            engine.Start();
            engine.Stop();
            // Runs counted after Stop, so only runs after the second Start pass the wait.
            int runs = animation.Runs;
            engine.Start();
            Assert.True(WaitFor(() => animation.Runs > runs));
            engine.Dispose();
        }
    }
}
