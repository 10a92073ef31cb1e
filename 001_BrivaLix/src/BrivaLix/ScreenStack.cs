using System.Collections.Generic;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    /// The container of a window's screens, each registered under a name. Screens join it hidden
    /// when they are made; one screen is shown at a time.
    /// </summary>
    public class ScreenStack : Control
    {
        Dictionary<string, BaseScreen> screens = new Dictionary<string, BaseScreen>();
        BaseScreen currentScreen;

        public BaseScreen CurrentScreen
        {
            get { return currentScreen; }
        }

        public void AddScreen(string name, BaseScreen screen)
        {
            screens.Add(name, screen);
        }

        /// <summary>
        /// Hides the shown screen and shows the named one. An unknown name throws.
        /// </summary>
        public void SwitchToScreen(string name)
        {
            BaseScreen next = screens[name];
            if (currentScreen != null && currentScreen != next)
                currentScreen.Visible = false;
            currentScreen = next;
            next.Visible = true;
            next.BringToFront();
            next.OnScreenShow();
        }
    }
}
