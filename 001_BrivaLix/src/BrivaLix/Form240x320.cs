using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    /// The program's 240x320 window. It holds the six screens in one ScreenStack and opens on Main.
    /// </summary>
    public class Form240x320 : Form
    {
        ScreenStack screenStack;

        public Form240x320()
        {
            Text = Program.ProgramTitle;
            ClientSize = new Size(240, 320);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;

            screenStack = new ScreenStack();
            screenStack.Bounds = ClientRectangle;
            Controls.Add(screenStack);
            // The screens draw while they are built, which makes their windows; the stack's window,
            // which they belong in, has to exist first.
            CreateHandle();
            _ = screenStack.Handle;
            screenStack.AddScreen("Main", new ScrMain240x320(screenStack));
            screenStack.AddScreen("Options", new ScrOptions240x320(screenStack));
            screenStack.AddScreen("Countries", new ScrCountryList240x320(screenStack));
            screenStack.AddScreen("PosMon", new ScrPosMon240x320(screenStack));
            screenStack.AddScreen("About", new ScrAbout240x320(screenStack));
            screenStack.AddScreen("Support", new ScrSupport240x320(screenStack));
            screenStack.SwitchToScreen("Main");
        }

        /// <summary>
        /// Stopping a screen's animations pumps messages, which must happen before the message loop
        /// is told to end, so it is done while the window closes rather than when it is disposed.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);
            foreach (BaseScreen screen in screenStack.Controls)
                screen.AnimationEngine.Stop();
        }
    }
}
