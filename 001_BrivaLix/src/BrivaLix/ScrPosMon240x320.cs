/*
 * Shows a 240×320 status screen of GPS and cell positions, with a clock and a back button. The
 * constructor makes the fonts and loads the images before InitializeComponent, which needs both.
 * InitializeComponent builds the labels into screenControls and starts a one-second timer whose
 * Tick rewrites the clock, the GPS coordinates and the cell status. Most labels report a change by
 * having only their own rectangle copied from the off-screen buffer to the window, while the clock
 * label invalidates the whole screen. The back button switches the parent stack to the "Options"
 * screen.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Reflection;
using System.Threading;

namespace BrivaLix
{
    public class ScrPosMon240x320 : BaseScreen {
        /// <summary>
        /// Made in CreateFonts and disposed together in Dispose; the number is the point size and
        /// the last letter matches the Regular or Bold style given there, so a new font field has
        /// to be added to both methods.
        /// </summary>
        private Font font_t10r, font_t10b, font_t9r, font_t9b, font_t8r, font_t8b, font_t7r, font_t7b, font_t6r, font_t6b;

        /// <summary>
        /// Fires on the UI thread every 1000 ms and drives timer1_Tick; it is created last in
        /// InitializeComponent, after every label it writes exists.
        /// </summary>
        System.Windows.Forms.Timer timer1;

        ImageButton backButton;

        TextLabel gpsStatusText;
        TextLabel gpsLAText;
        TextLabel gpsLOText;

        TextLabel gsmStatusText;
        TextLabel gsmCellIDText;
        TextLabel gsmLAText;
        TextLabel gsmLOText;

        TextLabel timeText;

        public ScrPosMon240x320(ScreenStack parent)
            : base(parent) {

            // Fonts and images must exist before InitializeComponent, which assigns the font
            // fields and reads images["button_left_down2.png"] and the background image.
            CreateFonts();
            LoadImages();

            InitializeComponent();
            Render();
        }

        /// <summary>
        /// The timer is stopped first so that no Tick updates labels while the screen is being torn
        /// down. The screen then leaves the options' event and releases its timer and fonts.
        /// </summary>
        protected override void Dispose(bool disposing) {
            timer1.Enabled = false;
            if (disposing) {
                Program.Options.OptionsChanged -= new EventHandler(Options_OptionsChanged);
                timer1.Dispose();
                foreach (Font font in new Font[] { font_t10r, font_t10b, font_t9r, font_t9b, font_t8r, font_t8b, font_t7r, font_t7b, font_t6r, font_t6b })
                    font.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The background is drawn before any control is built over it; positions are pixels of the
        /// 240×320 layout, with captions at x 15 and values at x 80.
        /// </summary>
        private void InitializeComponent() {

            RenderBackground();

            TextLabel caption = new TextLabel(this, new Rectangle(15, 10, 160, 24), screenRenderInfo);
            caption.HorizontalAlignment = StringAlignment.Center;
            caption.Font = font_t10b;
            caption.Color = Color.FromArgb(147, 161, 179);
            caption.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            caption.HorizontalAlignment = StringAlignment.Near;
            caption.VerticalAlignment = StringAlignment.Center;

            caption.Text = Program.LocatorScreenText;

            screenControls.Add(caption);

            TextLabel gpsTitle = new TextLabel(this, new Rectangle(15, 60, 210, 12), screenRenderInfo);
            gpsTitle.Font = font_t10r;
            gpsTitle.Color = Color.FromArgb(147, 161, 179);
            gpsTitle.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsTitle.HorizontalAlignment = StringAlignment.Center;
            gpsTitle.VerticalAlignment = StringAlignment.Center;

            gpsTitle.Text = "GPS";

            screenControls.Add(gpsTitle);

            TextLabel gpsStatusLabel = new TextLabel(this, new Rectangle(15, 80, 60, 12), screenRenderInfo);
            gpsStatusLabel.Font = font_t8r;
            gpsStatusLabel.Color = Color.FromArgb(147, 161, 179);
            gpsStatusLabel.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsStatusLabel.HorizontalAlignment = StringAlignment.Near;
            gpsStatusLabel.VerticalAlignment = StringAlignment.Center;

            gpsStatusLabel.Text = Program.UseGPSPositioningDescription;
            screenControls.Add(gpsStatusLabel);

            gpsStatusText = new TextLabel(this, new Rectangle(80, 80, 90, 12), screenRenderInfo);
            gpsStatusText.Font = font_t8r;
            gpsStatusText.Color = Color.FromArgb(147, 161, 179);
            gpsStatusText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsStatusText.HorizontalAlignment = StringAlignment.Near;
            gpsStatusText.VerticalAlignment = StringAlignment.Center;
            gpsStatusText.Text = Program.StatusUnknownText;
            screenControls.Add(gpsStatusText);

            TextLabel gpsL1 = new TextLabel(this, new Rectangle(15, 100, 60, 12), screenRenderInfo);
            gpsL1.Font = font_t8r;
            gpsL1.Color = Color.FromArgb(147, 161, 179);
            gpsL1.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsL1.HorizontalAlignment = StringAlignment.Near;
            gpsL1.VerticalAlignment = StringAlignment.Center;
            gpsL1.Text = Program.LatitudeText + ":";
            screenControls.Add(gpsL1);

            gpsLAText = new TextLabel(this, new Rectangle(80, 100, 90, 12), screenRenderInfo);
            gpsLAText.Font = font_t8r;
            gpsLAText.Color = Color.FromArgb(147, 161, 179);
            gpsLAText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsLAText.HorizontalAlignment = StringAlignment.Near;
            gpsLAText.VerticalAlignment = StringAlignment.Center;
            gpsLAText.Text = "00.000000";
            screenControls.Add(gpsLAText);

            TextLabel gpsL2 = new TextLabel(this, new Rectangle(15, 120, 60, 12), screenRenderInfo);
            gpsL2.Font = font_t8r;
            gpsL2.Color = Color.FromArgb(147, 161, 179);
            gpsL2.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsL2.HorizontalAlignment = StringAlignment.Near;
            gpsL2.VerticalAlignment = StringAlignment.Center;
            gpsL2.Text = Program.LongitudeText + ":";
            screenControls.Add(gpsL2);

            gpsLOText = new TextLabel(this, new Rectangle(80, 120, 90, 12), screenRenderInfo);
            gpsLOText.Font = font_t8r;
            gpsLOText.Color = Color.FromArgb(147, 161, 179);
            gpsLOText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gpsLOText.HorizontalAlignment = StringAlignment.Near;
            gpsLOText.VerticalAlignment = StringAlignment.Center;
            gpsLOText.Text = "00.000000";
            screenControls.Add(gpsLOText);

            TextLabel cellTitle = new TextLabel(this, new Rectangle(15, 150, 210, 12), screenRenderInfo);
            cellTitle.Font = font_t10r;
            cellTitle.Color = Color.FromArgb(147, 161, 179);
            cellTitle.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            cellTitle.HorizontalAlignment = StringAlignment.Center;
            cellTitle.VerticalAlignment = StringAlignment.Center;

            cellTitle.Text = Program.CellText;
            screenControls.Add(cellTitle);

            TextLabel gsmL1 = new TextLabel(this, new Rectangle(15, 170, 60, 12), screenRenderInfo);
            gsmL1.Font = font_t8r;
            gsmL1.Color = Color.FromArgb(147, 161, 179);
            gsmL1.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmL1.HorizontalAlignment = StringAlignment.Near;
            gsmL1.VerticalAlignment = StringAlignment.Center;
            gsmL1.Text = Program.StatusText + ":";
            screenControls.Add(gsmL1);

            gsmStatusText = new TextLabel(this, new Rectangle(80, 170, 90, 12), screenRenderInfo);
            gsmStatusText.Font = font_t8r;
            gsmStatusText.Color = Color.FromArgb(147, 161, 179);
            gsmStatusText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmStatusText.HorizontalAlignment = StringAlignment.Near;
            gsmStatusText.VerticalAlignment = StringAlignment.Center;
            gsmStatusText.Text = "Not detected";

            if (Program.Options.GsmDetected && !Program.Options.LockGsm && Program.GsmLocationProvider.Detected)
            {
                if (Program.GsmLocationProvider.Available)
                {
                    gsmStatusText.Text = Program.StatusAvailableText;
                }
                else
                {
                    gsmStatusText.Text = Program.StatusDetectedText;
                }
            }
            screenControls.Add(gsmStatusText);

            TextLabel gsmL2 = new TextLabel(this, new Rectangle(15, 190, 60, 12), screenRenderInfo);
            gsmL2.Font = font_t8r;
            gsmL2.Color = Color.FromArgb(147, 161, 179);
            gsmL2.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmL2.HorizontalAlignment = StringAlignment.Near;
            gsmL2.VerticalAlignment = StringAlignment.Center;
            gsmL2.Text = Program.CellTowerText + ":";
            screenControls.Add(gsmL2);

            gsmCellIDText = new TextLabel(this, new Rectangle(80, 190, 140, 12), screenRenderInfo);
            gsmCellIDText.Font = font_t8r;
            gsmCellIDText.Color = Color.FromArgb(147, 161, 179);
            gsmCellIDText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmCellIDText.HorizontalAlignment = StringAlignment.Near;
            gsmCellIDText.VerticalAlignment = StringAlignment.Center;
            gsmCellIDText.Text = Program.StatusUnknownText;
            screenControls.Add(gsmCellIDText);


            TextLabel gsmL3 = new TextLabel(this, new Rectangle(15, 210, 60, 12), screenRenderInfo);
            gsmL3.Font = font_t8r;
            gsmL3.Color = Color.FromArgb(147, 161, 179);
            gsmL3.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmL3.HorizontalAlignment = StringAlignment.Near;
            gsmL3.VerticalAlignment = StringAlignment.Center;
            gsmL3.Text = Program.LatitudeText + ":";
            screenControls.Add(gsmL3);

            gsmLAText = new TextLabel(this, new Rectangle(80, 210, 90, 12), screenRenderInfo);
            gsmLAText.Font = font_t8r;
            gsmLAText.Color = Color.FromArgb(147, 161, 179);
            gsmLAText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmLAText.HorizontalAlignment = StringAlignment.Near;
            gsmLAText.VerticalAlignment = StringAlignment.Center;
            gsmLAText.Text = "00.000000";
            screenControls.Add(gsmLAText);

            TextLabel gsmL4 = new TextLabel(this, new Rectangle(15, 230, 60, 12), screenRenderInfo);
            gsmL4.Font = font_t8r;
            gsmL4.Color = Color.FromArgb(147, 161, 179);
            gsmL4.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmL4.HorizontalAlignment = StringAlignment.Near;
            gsmL4.VerticalAlignment = StringAlignment.Center;
            gsmL4.Text = Program.LongitudeText + ":";
            screenControls.Add(gsmL4);

            gsmLOText = new TextLabel(this, new Rectangle(80, 230, 90, 12), screenRenderInfo);
            gsmLOText.Font = font_t8r;
            gsmLOText.Color = Color.FromArgb(147, 161, 179);
            gsmLOText.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            gsmLOText.HorizontalAlignment = StringAlignment.Near;
            gsmLOText.VerticalAlignment = StringAlignment.Center;
            gsmLOText.Text = "00.000000";
            screenControls.Add(gsmLOText);

            timeText = new TextLabel(this, new Rectangle(175, 291, 50, 12), screenRenderInfo);
            timeText.HorizontalAlignment = System.Drawing.StringAlignment.Near;
            timeText.Font = font_t8r;
            timeText.Color = Color.FromArgb(76, 115, 153);
            timeText.ControlUpdated += new EventHandler(child_ControlUpdated);
            timeText.Text = DateTime.Now.ToString(Program.TimeFormat);
            screenControls.Add(timeText);


            // Left CMD buttons
            backButton = new ImageButton(this, 3, 277, images["button_left_down2.png"], images["button_left_down2_press.png"], Program.BackButtonText, screenRenderInfo);
            backButton.TextOffset = new Point(10, 0);
            backButton.Color = Color.FromArgb(214, 219, 239);
            backButton.Font = font_t10b;
            backButton.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            backButton.Click += new EventHandler(backButton_Click);
            screenControls.Add(backButton);


            RenderBackground();


            timer1 = new System.Windows.Forms.Timer();
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(timer1_Tick);
            timer1.Enabled = true;

            Program.Options.OptionsChanged += new EventHandler(Options_OptionsChanged);
        }

        void Options_OptionsChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Every value is rewritten on each tick, so a reading is never more than about a second
        /// old; any exception is logged and swallowed so the timer keeps firing.
        /// </summary>
        void timer1_Tick(object sender, EventArgs e)
        {
            try
            {
                // The time format chosen in Options: "HH:mm", or "t", the current culture's short
                // time pattern.
                timeText.Text = DateTime.Now.ToString(Program.TimeFormat);

                gpsStatusText.Text = Program.GpsStateUnknown;
                gpsLAText.Text = Program.GpsLocationProvider.CurrentLocation.Latitude.ToString();
                gpsLOText.Text = Program.GpsLocationProvider.CurrentLocation.Longitude.ToString();

                gsmCellIDText.Text = Program.StatusUnknownText;
                // A cell radio in use, by the rule of the setup, shows its status and position.
                if (Program.Options.GsmDetected && !Program.Options.LockGsm && Program.GsmLocationProvider.Detected)
                {
                    gsmLAText.Text = Program.GsmLocationProvider.CurrentLocation.Latitude.ToString();
                    gsmLOText.Text = Program.GsmLocationProvider.CurrentLocation.Longitude.ToString();
                    gsmStatusText.Text = Program.GsmLocationProvider.Available ? Program.StatusAvailableText : Program.StatusDetectedText;
                }
                else
                {
                    // Without a usable cell radio the coordinates go back to the placeholder the
                    // labels start with.
                    gsmLAText.Text = "00.000000";
                    gsmLOText.Text = "00.000000";
                    gsmStatusText.Text = Program.StatusDisabledText;
                }
            }
            catch (Exception exc)
            {
                SystemLog.Exception(exc);
            }
        }

        private void backButton_Click(object sender, EventArgs e)
        {
            // A screen not placed in a stack has no parent, and the click then does nothing.
            if (ParentStack != null)
            {
                ParentStack.SwitchToScreen("Options");
            }
        }

        /// <summary>
        /// Control.Invoke needs a window handle, so before the screen is Created the repaint runs
        /// directly; afterwards Invoke runs it on the thread that owns the handle.
        /// </summary>
        private void child_ControlUpdated(object sender, EventArgs e) {
            if (Created)
                this.Invoke(new MethodInvoker(UpdateScreenView));
            else
                UpdateScreenView();
        }

        private void child_ControlPartiallyUpdated(object sender, EventArgs e) {
            if (Created)
                this.Invoke(new EventHandler(UpdateChildView), sender, e);
            else
                UpdateChildView(sender, e);
        }

        public void UpdateScreenView() {
            Invalidate();
        }

        /// <summary>
        /// Source and destination rectangles are the same, so buffer and window share coordinates;
        /// for gpsLAText at (80, 100, 90, 12) only that 90×12 area is copied.
        /// </summary>
        void UpdateChildView(object sender, EventArgs e) {
            using (Graphics g = CreateGraphics()) {
                Rectangle r = ((ScreenControl)sender).Bounds;
                g.DrawImage(screenRenderInfo.ScrBuffer, r, r, GraphicsUnit.Pixel);
            }
        }

        protected override void RenderBackground() {
            images["bg_1.2.png"].Render(screenRenderInfo.ScrGraphics, 0, 0);
            base.RenderBackground();
        }

        /// <summary>
        /// Each image is loaded at the pixel size it is drawn at; the background's 240×320 covers
        /// the whole screen.
        /// </summary>
        protected void LoadImages() {

            LoadImage240x320("bg_1.2.png", new Size(240, 320));
            LoadImage240x320("button_left_down2.png", new Size(116, 40));
            LoadImage240x320("button_left_down2_press.png", new Size(116, 40));

            LoadImage240x320("chbox_on.png", new Size(16, 16));
            LoadImage240x320("chbox_off.png", new Size(16, 16));
            LoadImage240x320("chbox_na.png", new Size(16, 16));

            LoadImage240x320("dotline.png", new Size(223, 1));

            LoadImage240x320("arrow_right.png", new Size(5, 9));
            LoadImage240x320("arrow_right_press.png", new Size(5, 9));
        }

        private void CreateFonts() {
            font_t10r = new System.Drawing.Font("tahoma", 10F, System.Drawing.FontStyle.Regular);
            font_t10b = new System.Drawing.Font("tahoma", 10F, System.Drawing.FontStyle.Bold);
            font_t9r = new System.Drawing.Font("tahoma", 9F, System.Drawing.FontStyle.Regular);
            font_t9b = new System.Drawing.Font("tahoma", 9F, System.Drawing.FontStyle.Bold);
            font_t8r = new System.Drawing.Font("tahoma", 8F, System.Drawing.FontStyle.Regular);
            font_t8b = new System.Drawing.Font("tahoma", 8F, System.Drawing.FontStyle.Bold);
            font_t7r = new System.Drawing.Font("tahoma", 7F, System.Drawing.FontStyle.Regular);
            font_t7b = new System.Drawing.Font("tahoma", 7F, System.Drawing.FontStyle.Bold);
            font_t6r = new System.Drawing.Font("tahoma", 6F, System.Drawing.FontStyle.Regular);
            font_t6b = new System.Drawing.Font("tahoma", 6F, System.Drawing.FontStyle.Bold);
        }
    }
}
