/*
 * Builds the support screen and keeps its clock running. The constructor loads the background and
 * button images, creates the title, back button, clock label and a one-item list in the screen's
 * off-screen buffer, and then renders. A one-second timer rewrites the clock label. The back
 * button asks the owning ScreenStack to show the screen registered as "Options".
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    /// Support screen for a 240x320 layout: title, clock, one list item with the support text and
    /// links, and a back button to the Options screen.
    /// </summary>
    public class ScrSupport240x320 : BaseScreen
    {
        /// <summary>
        /// Both fonts belong to this screen: they are shared by its labels and button and are
        /// disposed in Dispose.
        /// </summary>
        Font font_t10b;
        Font font_t8r;

        /// <summary>
        /// Ticks once a second on the UI thread and replaces the clock label's text with the
        /// current time.
        /// </summary>
        System.Windows.Forms.Timer timer1;

        ImageButton backButton;
        ListBox listBox1;
        TextLabel timeText;

        public ScrSupport240x320(ScreenStack parent)
            : base(parent)
        {
            font_t10b = new Font("tahoma", 10, FontStyle.Bold);
            font_t8r = new Font("tahoma", 8, FontStyle.Regular);
            // These loads must come before InitializeComponent, which looks up the images in the
            // images map by their file names.
            LoadImage240x320("bg_1.2.png", new Size(240, 320));
            LoadImage240x320("button_left_down2.png", new Size(116, 40));
            LoadImage240x320("button_left_down2_press.png", new Size(116, 40));
            InitializeComponent();
            Render();
        }

        /// <summary>
        /// The timer is switched off before anything else, on both the disposing and the finalizing
        /// path, so that no tick fires on a label whose font is being released.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            timer1.Enabled = false;
            if (disposing)
            {
                timer1.Dispose();
                font_t10b.Dispose();
                font_t8r.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            RenderBackground();

            TextLabel title = new TextLabel(this, new Rectangle(15, 10, 180, 24), screenRenderInfo);
            title.Font = font_t10b;
            title.Color = Color.FromArgb(147, 161, 179);
            title.ControlUpdated += new EventHandler(ChildUpdated);
            title.HorizontalAlignment = StringAlignment.Near;
            title.VerticalAlignment = StringAlignment.Center;
            title.Text = Program.SupportMenuItemText;
            screenControls.Add(title);

            backButton = new ImageButton(this, 3, 277, images["button_left_down2.png"], images["button_left_down2_press.png"],
                Program.BackButtonText, screenRenderInfo);
            backButton.TextOffset = new Point(10, 0);
            backButton.Color = Color.FromArgb(214, 219, 239);
            backButton.Font = font_t10b;
            backButton.ControlUpdated += new EventHandler(ChildUpdated);
            backButton.Click += new EventHandler(backButton_Click);
            screenControls.Add(backButton);

            timeText = new TextLabel(this, new Rectangle(175, 291, 50, 12), screenRenderInfo);
            timeText.HorizontalAlignment = StringAlignment.Near;
            timeText.Font = font_t8r;
            timeText.Color = Color.FromArgb(76, 115, 153);
            timeText.ControlUpdated += new EventHandler(ChildUpdated);
            timeText.Text = DateTime.Now.ToString(Program.TimeFormat);
            screenControls.Add(timeText);

            listBox1 = new ListBox(this, new Rectangle(15, 56, 210, 219), screenRenderInfo);
            listBox1.ItemHeight = 220;
            listBox1.Add(new SupportListBoxItem("sli1"));
            listBox1.ControlUpdated += new EventHandler(ChildUpdated);
            screenControls.Add(listBox1);

            RenderBackground();

            timer1 = new System.Windows.Forms.Timer();
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(timer1_Tick);
            timer1.Enabled = true;
        }

        /// <summary>
        /// A failure while formatting or drawing the time is logged and goes no further than the
        /// handler, so the timer keeps ticking.
        /// </summary>
        void timer1_Tick(object sender, EventArgs e)
        {
            try
            {
                timeText.Text = DateTime.Now.ToString(Program.TimeFormat);
            }
            catch (Exception ex)
            {
                SystemLog.Exception(ex);
            }
        }

        /// <summary>
        /// Does nothing when the screen has no stack. Otherwise "Options" must be a registered
        /// name, because SwitchToScreen throws for an unknown name.
        /// </summary>
        private void backButton_Click(object sender, EventArgs e)
        {
            if (ParentStack != null)
                ParentStack.SwitchToScreen("Options");
        }

        protected override void RenderBackground()
        {
            // The background image is drawn at (0, 0) into the shared buffer before the base
            // class's background work runs.
            images["bg_1.2.png"].Render(screenRenderInfo.ScrGraphics, 0, 0);
            base.RenderBackground();
        }
    }
}
