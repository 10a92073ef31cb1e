/*
 * Shows Moon data for a chosen date on a 240x320 screen. The constructor builds fonts, images and
 * controls, then fills the labels and renders. Each control's ControlUpdated goes to ChildUpdated
 * so its changes redraw. UpdateMoonInfo runs again when the screen is shown, when the calendar
 * date changes, and when a provider reports a new position; provider reports are passed to the UI
 * thread. Dispose undoes the provider subscriptions and frees the fonts.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using BrivaLix.AstroPlanetsLib;
using CF_GarrozoLib;

namespace BrivaLix
{
    /// <summary>
    /// The Main screen: a week calendar and, for its date, the Moon's phase, age, percent lit,
    /// zodiac sign, moonrise and moonset at the location in use, which is shown too. A tap on the
    /// reset label returns to today; Options opens the Options screen and Exit closes the window.
    /// </summary>
    public class ScrMain240x320 : BaseScreen
    {
        Font font_t10b;
        Font font_t9r;
        Font font_t8r;
        Font font_t7r;

        /// <summary>
        /// One calculator is reused by every UpdateMoonInfo call.
        /// </summary>
        MoonCalc moonCalc = new MoonCalc();

        Calendar calendar;
        TextLabel resetText;
        TextLabel phaseText;
        TextLabel ageText;
        TextLabel visibleText;
        TextLabel zodiacText;
        TextLabel moonriseText;
        TextLabel moonsetText;
        TextLabel locationText;
        ImageButton optionsButton;
        ImageButton exitButton;

        public ScrMain240x320(ScreenStack parent)
            : base(parent)
        {
            // Order matters: InitializeComponent reads the font fields and the images dictionary,
            // and UpdateMoonInfo reads calendar.Date, so each step needs the ones before it.
            CreateFonts();
            LoadImages();
            InitializeComponent();
            UpdateMoonInfo();
            Render();
        }

        /// <summary>
        /// The screen leaves the providers' events and releases its fonts.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Without this, the providers would keep a reference to this screen and go on
                // calling provider_LocationChanged after it is gone.
                Program.GpsLocationProvider.LocationChanged -= new EventHandler(provider_LocationChanged);
                Program.GsmLocationProvider.LocationChanged -= new EventHandler(provider_LocationChanged);
                // The screen owns these four fonts; the controls only hold references to them.
                foreach (Font font in new Font[] { font_t10b, font_t9r, font_t8r, font_t7r })
                    font.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            RenderBackground();

            calendar = new Calendar(this, new Rectangle(46, 6, 148, 46), screenRenderInfo);
            calendar.Image = images["day.png"];
            calendar.ImageSelected = images["day_selected.png"];
            calendar.Font = font_t9r;
            calendar.Color = Color.FromArgb(214, 219, 239);
            calendar.DayFont = font_t7r;
            calendar.ControlUpdated += new EventHandler(ChildUpdated);
            calendar.DateChanged += new EventHandler(calendar_DateChanged);
            screenControls.Add(calendar);

            resetText = AddLabel(new Rectangle(60, 54, 120, 26), font_t7r, Color.FromArgb(76, 115, 153));
            resetText.Text = Program.TapHereText + "\n" + Program.ResetDateText;
            resetText.MouseUp += new MouseEventHandler(resetText_MouseUp);

            phaseText = AddLabel(new Rectangle(10, 86, 220, 20), font_t10b, Color.FromArgb(214, 219, 239));
            ageText = AddLabel(new Rectangle(10, 108, 220, 16), font_t8r, Color.FromArgb(147, 161, 179));
            visibleText = AddLabel(new Rectangle(10, 126, 220, 16), font_t8r, Color.FromArgb(147, 161, 179));
            zodiacText = AddLabel(new Rectangle(10, 144, 220, 16), font_t8r, Color.FromArgb(147, 161, 179));
            moonriseText = AddLabel(new Rectangle(10, 170, 220, 16), font_t8r, Color.FromArgb(147, 161, 179));
            moonsetText = AddLabel(new Rectangle(10, 188, 220, 16), font_t8r, Color.FromArgb(147, 161, 179));
            locationText = AddLabel(new Rectangle(10, 214, 220, 32), font_t8r, Color.FromArgb(147, 161, 179));

            optionsButton = new ImageButton(this, 3, 277, images["button_left_down2.png"], images["button_left_down2_press.png"],
                Program.OptionsButtonText, screenRenderInfo);
            optionsButton.TextOffset = new Point(10, 0);
            optionsButton.Color = Color.FromArgb(214, 219, 239);
            optionsButton.Font = font_t10b;
            optionsButton.ControlUpdated += new EventHandler(ChildUpdated);
            optionsButton.Click += new EventHandler(optionsButton_Click);
            screenControls.Add(optionsButton);

            exitButton = new ImageButton(this, 121, 277, images["button_right_down2.png"], images["button_right_down2_press.png"],
                Program.ExitButtonText, screenRenderInfo);
            exitButton.TextOffset = new Point(-10, 0);
            exitButton.Color = Color.FromArgb(214, 219, 239);
            exitButton.Font = font_t10b;
            exitButton.ControlUpdated += new EventHandler(ChildUpdated);
            exitButton.Click += new EventHandler(exitButton_Click);
            screenControls.Add(exitButton);

            RenderBackground();

            Program.GpsLocationProvider.LocationChanged += new EventHandler(provider_LocationChanged);
            Program.GsmLocationProvider.LocationChanged += new EventHandler(provider_LocationChanged);
        }

        /// <summary>
        /// Adds a centred label with one font and colour. It is hooked to ChildUpdated so a text
        /// change redraws it, and registered in screenControls.
        /// </summary>
        TextLabel AddLabel(Rectangle bounds, Font font, Color color)
        {
            TextLabel label = new TextLabel(this, bounds, screenRenderInfo);
            label.Font = font;
            label.Color = color;
            label.HorizontalAlignment = StringAlignment.Center;
            label.VerticalAlignment = StringAlignment.Center;
            label.ControlUpdated += new EventHandler(ChildUpdated);
            screenControls.Add(label);
            return label;
        }

        /// <summary>
        /// GPS while it is enabled and has a position, else the cell tower likewise, else the
        /// location kept in Options.
        /// </summary>
        Location CurrentLocation()
        {
            // Starts from the Options location and replaces it only with an enabled, Available
            // provider. For example, with GPS enabled but no fix and GSM enabled and Available,
            // the cell position is used.
            GeoLocation geo = new GeoLocation(Program.Options.Latitude, Program.Options.Longitude);
            if (Program.Options.EnableGps && Program.GpsLocationProvider.Available)
                geo = Program.GpsLocationProvider.CurrentLocation;
            else if (Program.Options.EnableGsm && Program.GsmLocationProvider.Available)
                geo = Program.GsmLocationProvider.CurrentLocation;
            return new Location(geo.Latitude, geo.Longitude);
        }

        static string PhaseText(MoonPhase phase)
        {
            switch (phase)
            {
                case MoonPhase.New: return Program.MoonPhaseNew;
                case MoonPhase.WaxingCrescent: return Program.MoonPhaseWaxingCrescent;
                case MoonPhase.FirstQuarter: return Program.MoonPhaseFirstQuarter;
                case MoonPhase.WaxingGibbous: return Program.MoonPhaseWaxingGibbous;
                case MoonPhase.Full: return Program.MoonPhaseFull;
                case MoonPhase.WaningGibbous: return Program.MoonPhaseWaningGibbous;
                case MoonPhase.LastQuarter: return Program.MoonPhaseLastQuarter;
                case MoonPhase.WaningCrescent: return Program.MoonPhaseWaningCrescent;
            }
            // Any phase value not listed falls back to the unknown text.
            return Program.MoonPhaseUnknown;
        }

        static string EventText(MoonLocation ml)
        {
            // When the event has no time on that date, the calculator's message is shown in place
            // of a time.
            return ml.IsSet ? ml.TimeStamp.ToString(Program.TimeFormat) : ml.Message;
        }

        /// <summary>
        /// Shows the Moon for the calendar's date at the current location, with rise and set in the
        /// local time of that date.
        /// </summary>
        public void UpdateMoonInfo()
        {
            Location location = CurrentLocation();
            MoonInfo mi = moonCalc.BasicCalc(calendar.Date);
            // The offset is taken for the calendar's date, not for today. A date on the other side
            // of a daylight-saving change therefore gets that date's own offset, for example 2.0
            // hours instead of 1.0.
            moonCalc.AdvancedCalc(mi, location, TimeZone.CurrentTimeZone.GetUtcOffset(calendar.Date).TotalHours);

            // The cast truncates, so an age of 1.9 shows as 1 and uses the singular day text.
            int age = (int)mi.Age;
            // With TropicalZodiac set, the sign is worked out from the Moon's longitude in place
            // of the calculator's own Zodiac value.
            ZodiacSighn zodiac = Program.Options.TropicalZodiac ? TropicalZodiac.GetSign(mi.Longitude) : mi.Zodiac;

            phaseText.Text = PhaseText(mi.Phase);
            ageText.Text = Program.AgeText + ": " + age + " " + (age == 1 ? Program.DayText : Program.DaysText);
            visibleText.Text = mi.Visible + "%";
            zodiacText.Text = Program.GetZodiacSighnText(zodiac);
            moonriseText.Text = Program.MoonriseText + ": " + EventText(mi.Moonrise);
            moonsetText.Text = Program.MoonsetText + ": " + EventText(mi.Moonset);
            locationText.Text = Program.MyLocationText + ":\n" + location.Latitude.ToString(true) + " " + location.Longitude.ToString(true);
        }

        public override void OnScreenShow()
        {
            // The screen recomputes on each show, because Options may have changed the location
            // source or the zodiac while it was hidden.
            UpdateMoonInfo();
            base.OnScreenShow();
        }

        void calendar_DateChanged(object sender, EventArgs e)
        {
            UpdateMoonInfo();
        }

        void resetText_MouseUp(object sender, MouseEventArgs e)
        {
            calendar.Date = DateTime.Now;
        }

        /// <summary>
        /// Providers report from their own thread; the screen follows on its own.
        /// </summary>
        void provider_LocationChanged(object sender, EventArgs e)
        {
            // BeginInvoke needs the window handle, so reports that arrive before the handle exists
            // are dropped. BeginInvoke also returns without waiting, so the polling thread is not
            // held up by the redraw.
            if (this.Created)
                this.BeginInvoke(new MethodInvoker(UpdateMoonInfo));
        }

        private void optionsButton_Click(object sender, EventArgs e)
        {
            // A screen that is not in a stack has nowhere to switch to, so the tap does nothing.
            if (ParentStack != null)
                ParentStack.SwitchToScreen("Options");
        }

        private void exitButton_Click(object sender, EventArgs e)
        {
            Form form = FindForm();
            if (form != null)
                form.Close();
        }

        protected override void RenderBackground()
        {
            // The full-screen image is drawn first so the base rendering lands on top of it.
            images["bg_1.2.png"].Render(screenRenderInfo.ScrGraphics, 0, 0);
            base.RenderBackground();
        }

        protected void LoadImages()
        {
            // Sizes are in pixels for the 240x320 layout and match the bounds used in
            // InitializeComponent.
            LoadImage240x320("bg_1.2.png", new Size(240, 320));
            LoadImage240x320("button_left_down2.png", new Size(116, 40));
            LoadImage240x320("button_left_down2_press.png", new Size(116, 40));
            LoadImage240x320("button_right_down2.png", new Size(116, 40));
            LoadImage240x320("button_right_down2_press.png", new Size(116, 40));
            LoadImage240x320("day.png", new Size(20, 18));
            LoadImage240x320("day_selected.png", new Size(20, 18));
        }

        private void CreateFonts()
        {
            font_t10b = new Font("tahoma", 10, FontStyle.Bold);
            font_t9r = new Font("tahoma", 9, FontStyle.Regular);
            font_t8r = new Font("tahoma", 8, FontStyle.Regular);
            font_t7r = new Font("tahoma", 7, FontStyle.Regular);
        }
    }
}
