/*
 * Gives every UI test the same starting point. The settings, log and language files and the
 * position variables are cleared, the program's static parts are loaded as Program.Main loads
 * them, and a Form240x320 is opened. Screens are then driven by calling their protected mouse
 * handlers through reflection. Private fields are read the same way, and messages are pumped so
 * that timers and provider callbacks get to run. Dispose closes the window and stops both
 * providers so that nothing carries into the next test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

// Windows Forms objects and the program's static state are used by one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BrivaLix.Tests
{
    /// <summary>
    /// Starts the program's parts as Program.Main does, from a clean settings file, and works its
    /// screens with taps.
    /// </summary>
    public abstract class ProgramTest : IDisposable
    {
        /// <summary>
        /// The folder of the program's assembly, where the log file is removed before each test.
        /// </summary>
        protected static readonly string Folder = Path.GetDirectoryName(typeof(Program).Assembly.Location);
        protected Form240x320 form;

        protected ProgramTest()
        {
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", null);
            Environment.SetEnvironmentVariable("CELL_POSITION_FILE", null);
            // Deleting the files means each test begins with default options, no language file and
            // an empty log.
            File.Delete(Options.FilePath);
            File.Delete(Path.Combine(Folder, FileMessageLogWriter.FileName));
            File.Delete("BrivaLixLng.xml");
        }

        public virtual void Dispose()
        {
            // The form is null when a test disposed of it itself or never opened a window.
            if (form != null)
                form.Dispose();
            // Providers started by one test are stopped here so that they do not keep reporting
            // into the next.
            if (Program.GpsLocationProvider != null)
                Program.GpsLocationProvider.Stop();
            if (Program.GsmLocationProvider != null)
                Program.GsmLocationProvider.Stop();
            Environment.SetEnvironmentVariable("GPS_POSITION_FILE", null);
            Environment.SetEnvironmentVariable("CELL_POSITION_FILE", null);
            File.Delete(Options.FilePath);
            File.Delete("BrivaLixLng.xml");
        }

        protected static object Call(string method)
        {
            // Runs a private static, parameterless method of Program by name and returns its
            // result.
            return typeof(Program).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
        }

        /// <summary>
        /// Texts, options, language and providers, as Program.Main makes them before the window.
        /// </summary>
        protected static void LoadProgram()
        {
            // The order matters. Defaults come first, the options say which language to use, and
            // the language file then overwrites the defaults it names.
            Call("FillDefaultStrings");
            Call("LoadOptions");
            Call("LoadLanguages");
            Program.GsmLocationProvider = new GsmLocationProvider();
            Program.GpsLocationProvider = new GpsLocationProvider();
            Program.CountryLocationProvider = new CountryLocationProvider();
        }

        protected void OpenWindow()
        {
            // Showing the form and pumping messages once lets the window build its screens and
            // show the first one.
            form = new Form240x320();
            form.Show();
            Application.DoEvents();
        }

        protected BaseScreen Shown
        {
            // The form's first control is its ScreenStack, and the shown screen is the stack's
            // current one.
            get { return ((ScreenStack)form.Controls[0]).CurrentScreen; }
        }

        protected static void Mouse(BaseScreen screen, string method, int x, int y)
        {
            MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
            // Calls Control's protected handler directly, so the screen gets the event without any
            // real window input.
            typeof(Control).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(screen, new object[] { e });
        }

        protected static void Tap(BaseScreen screen, int x, int y)
        {
            // A press and a release at the same point, followed by pumped messages so that any
            // screen switch or redraw it starts has run before the test checks.
            Mouse(screen, "OnMouseDown", x, y);
            Mouse(screen, "OnMouseUp", x, y);
            Application.DoEvents();
        }

        protected static List<ScreenControl> Controls(BaseScreen screen)
        {
            // The screen's private list of controls, in the order they were added.
            return (List<ScreenControl>)typeof(BaseScreen).GetField("screenControls", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(screen);
        }

        protected static List<string> Texts(BaseScreen screen)
        {
            // Only text labels count, so the order follows that list.
            return Controls(screen).OfType<TextLabel>().Select(t => t.Text).ToList();
        }

        protected static Calendar CalendarOf(BaseScreen screen)
        {
            return Controls(screen).OfType<Calendar>().Single();
        }

        /// <summary>
        /// Pumps messages until the condition holds or ten seconds pass.
        /// </summary>
        protected static bool WaitFor(Func<bool> condition)
        {
            DateTime end = DateTime.Now.AddSeconds(10);
            // Checks every 50 ms, pumping messages in between so that timer ticks and provider
            // updates can run. It stops after ten seconds.
            while (!condition() && DateTime.Now < end)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            // Checks once more, so a condition that became true during the last wait still counts.
            return condition();
        }

        protected static string PositionFile(string name, string text)
        {
            // Goes in the temp folder under a fixed name, so a later call with the same name
            // overwrites the file.
            string file = Path.Combine(Path.GetTempPath(), name);
            File.WriteAllText(file, text);
            return file;
        }
    }
}
