/*
 * Builds the 240x320 options screen: a title, a back button, a clock label and a list box with
 * checkbox items bound to Program.Options and items that open other screens. Checkbox handlers
 * write each change into Program.Options, and the OptionsChanged subscription pushes GPS and GSM
 * state back into their items, so the screen and the options stay in step both ways. A one-second
 * timer refreshes the clock. Child controls ask for redraws through two handlers: one invalidates
 * the whole screen, the other copies only the control's own rectangle from the off-screen buffer.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using BrivaLix.AstroPlanetsLib;

namespace BrivaLix
{
    public class ScrOptions240x320 : BaseScreen
    {
        /// <summary>
        /// Tahoma fonts named by point size and regular or bold style, created in CreateFonts and
        /// disposed together in Dispose.
        /// </summary>
        Font font_t10r;
        Font font_t10b;
        Font font_t9r;
        Font font_t9b;
        Font font_t8r;
        Font font_t8b;
        Font font_t7r;
        Font font_t7b;
        Font font_t6r;
        Font font_t6b;

        private Timer timer1;
        private ImageButton backButton;
        private ListBox listBox1;
        private TextLabel timeText;
        private CheckBoxListBoxItem gpsCheckBox;
        private CheckBoxListBoxItem gsmCheckBox;
        private CheckBoxListBoxItem tropicalZodiacCheckBox;
        private CheckBoxListBoxItem use24hTimeFormatCheckBox;


        public ScrOptions240x320(ScreenStack parent)
            :
            base(parent)
        {
            // Fonts and images must exist before InitializeComponent, because it assigns these
            // fonts and looks images up by name in BaseScreen.images.
            this.CreateFonts();
            LoadImages();
            
            InitializeComponent();

            this.Render();
        }
        protected override void Dispose(bool disposing)
        {
            // The clock timer is stopped first so no tick updates labels after the screen is
            // disposed. The screen then leaves the options' event, which outlives it, and releases
            // its timer and fonts.
            this.timer1.Enabled = false;
            if (disposing)
            {
                Program.Options.OptionsChanged -= new EventHandler(Options_OptionsChanged);
                this.timer1.Dispose();
                foreach (Font font in new Font[] { font_t10r, font_t10b, font_t9r, font_t9b, font_t8r, font_t8b, font_t7r, font_t7b, font_t6r, font_t6b })
                    font.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// The order of listBox1.Add calls is the on-screen item order. The timer and the
        /// OptionsChanged subscription are set up last, after every item they touch exists.
        /// </summary>
        private void InitializeComponent()
        {
            this.RenderBackground();

            TextLabel titleLabel = new TextLabel(this, new Rectangle(15, 10, 160, 24), this.screenRenderInfo);
            titleLabel.HorizontalAlignment = StringAlignment.Center;
            titleLabel.Font = font_t10b;

            titleLabel.Color = Color.FromArgb(147, 161, 179);

            titleLabel.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);

            titleLabel.HorizontalAlignment = StringAlignment.Near;
            titleLabel.VerticalAlignment = StringAlignment.Center;
            titleLabel.Text = Program.OptionsScreenText;

            this.screenControls.Add(titleLabel);

            this.backButton = new ImageButton(this, 3, 277, BaseScreen.images["button_left_down2.png"], BaseScreen.images["button_left_down2_press.png"], Program.BackButtonText, screenRenderInfo);
            this.backButton.TextOffset = new Point(10, 0);

            this.backButton.Color = Color.FromArgb(214, 219, 239);
            this.backButton.Font = font_t10b;

            this.backButton.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);

            backButton.Click += new EventHandler(backButton_Click);

            this.screenControls.Add(backButton);

            this.timeText = new TextLabel(this, new Rectangle(175, 291, 50, 12), this.screenRenderInfo);
            this.timeText.HorizontalAlignment = StringAlignment.Near;
            this.timeText.Font = font_t8r;

            this.timeText.Color = Color.FromArgb(76, 115, 153);

            this.timeText.ControlUpdated += new EventHandler(child_ControlUpdated);
            this.timeText.Text = DateTime.Now.ToString(Program.TimeFormat);

            this.screenControls.Add(this.timeText);



            this.listBox1 = new ListBox(this, new Rectangle(16, 46, 208, 224), this.screenRenderInfo);

            listBox1.DelimiterImage = BaseScreen.images["hdots.png"];
            listBox1.ItemHeight = 38;

            this.gpsCheckBox = new CheckBoxListBoxItem("cbi1");

            gpsCheckBox.ImageChecked = BaseScreen.images["chbox_on.png"];
            gpsCheckBox.ImageUnchecked = BaseScreen.images["chbox_off.png"];
            gpsCheckBox.ImageDisabled = BaseScreen.images["chbox_na.png"];

            gpsCheckBox.Text1 = Program.UseGPSPositioningMenuItemText;
            gpsCheckBox.Color1 = Color.FromArgb(255, 255, 255);
            gpsCheckBox.Font1 = font_t8r;

            
            gpsCheckBox.Text2 = Program.UsedByDefaultText;
            gpsCheckBox.Color2 = Color.FromArgb(148, 162, 180);
            gpsCheckBox.Font2 = font_t7r;
            


            gpsCheckBox.Disabled = !Program.Options.GpsDetected;
            gpsCheckBox.CheckBoxchecked = Program.Options.EnableGps;

            gpsCheckBox.CheckedChanged += new EventHandler(gpsCheckBox_CheckedChanged);
            listBox1.Add(gpsCheckBox);


            

            this.gsmCheckBox = new CheckBoxListBoxItem("cbi2");

            gsmCheckBox.Disabled = !Program.Options.GsmDetected;
            gsmCheckBox.CheckBoxchecked = Program.Options.EnableGsm;

            gsmCheckBox.Selected = false;
            gsmCheckBox.ImageChecked = BaseScreen.images["chbox_on.png"];
            gsmCheckBox.ImageUnchecked = BaseScreen.images["chbox_off.png"];
            gsmCheckBox.ImageDisabled = BaseScreen.images["chbox_na.png"];

            gsmCheckBox.Text1 = Program.UseCellTowerPositioningMenuItemText;
            gsmCheckBox.Color1 = Color.FromArgb(255, 255, 255);
            gsmCheckBox.Font1 = font_t8r;


            if (Program.Options.LockGsm)
            {
                gsmCheckBox.Text2 = Program.UseCellTowerPositioningDescription1;
            }
            else
            {
                gsmCheckBox.Text2 = Program.UseCellTowerPositioningDescription2;
            }
            gsmCheckBox.Color2 = Color.FromArgb(148, 162, 180);
            gsmCheckBox.Font2 = font_t7r;


            gsmCheckBox.CheckedChanged += new EventHandler(gsmCheckBox_CheckedChanged);
            listBox1.Add(gsmCheckBox);




            tropicalZodiacCheckBox = new CheckBoxListBoxItem("cbi7");

            tropicalZodiacCheckBox.ImageChecked = BaseScreen.images["chbox_on.png"];
            tropicalZodiacCheckBox.ImageUnchecked = BaseScreen.images["chbox_off.png"];
            tropicalZodiacCheckBox.ImageDisabled = BaseScreen.images["chbox_na.png"];

            tropicalZodiacCheckBox.Text1 = Program.UseTropicalZodiacMenuItemText;
            tropicalZodiacCheckBox.Color1 = Color.FromArgb(255, 255, 255);
            tropicalZodiacCheckBox.Font1 = font_t8r;


            tropicalZodiacCheckBox.Text2 = Program.UseTropicalZodiacDescription;
            tropicalZodiacCheckBox.Color2 = Color.FromArgb(148, 162, 180);
            tropicalZodiacCheckBox.Font2 = font_t7r;



            tropicalZodiacCheckBox.CheckBoxchecked = Program.Options.TropicalZodiac;

            tropicalZodiacCheckBox.CheckedChanged += new EventHandler(tropicalZodiacCheckBox_CheckedChanged);
            listBox1.Add(tropicalZodiacCheckBox);




            use24hTimeFormatCheckBox = new CheckBoxListBoxItem("cbi8");

            use24hTimeFormatCheckBox.ImageChecked = BaseScreen.images["chbox_on.png"];
            use24hTimeFormatCheckBox.ImageUnchecked = BaseScreen.images["chbox_off.png"];
            use24hTimeFormatCheckBox.ImageDisabled = BaseScreen.images["chbox_na.png"];

            use24hTimeFormatCheckBox.Text1 = Program.Use24hMenuItemText;
            use24hTimeFormatCheckBox.Color1 = Color.FromArgb(255, 255, 255);
            use24hTimeFormatCheckBox.Font1 = font_t8r;


            use24hTimeFormatCheckBox.Text2 = Program.Use24hMenuItemDescription;
            use24hTimeFormatCheckBox.Color2 = Color.FromArgb(148, 162, 180);
            use24hTimeFormatCheckBox.Font2 = font_t7r;



            use24hTimeFormatCheckBox.CheckBoxchecked = Program.Options.Use24hTimeFormat;

            use24hTimeFormatCheckBox.CheckedChanged += new EventHandler(use24hTimeFormatCheckBox_CheckedChanged);
            
            use24hTimeFormatCheckBox.Disabled = true;
            listBox1.Add(use24hTimeFormatCheckBox);


            NextScreenListBoxItem manualPositionItem = new NextScreenListBoxItem("cbi3");
            manualPositionItem.Selected = false;

            manualPositionItem.ImageNext = BaseScreen.images["arrow_right.png"];
            manualPositionItem.ImageNextPressed = BaseScreen.images["arrow_right_press.png"];


            manualPositionItem.Text1 = Program.ManualPositionMenuItemText;
            manualPositionItem.Color1 = Color.FromArgb(255, 255, 255);
            manualPositionItem.Font1 = font_t8r;

            manualPositionItem.Text2 = Program.ManualPositionDescription+": "+TimeZone.CurrentTimeZone.StandardName;
            manualPositionItem.Color2 = Color.FromArgb(148, 162, 180);
            manualPositionItem.Font2 = font_t7r;
            manualPositionItem.ClickEnabled = true;

            manualPositionItem.Click += new EventHandler(manualPositionItem_Click);

            listBox1.Add(manualPositionItem);



            NextScreenListBoxItem locatorItem = new NextScreenListBoxItem("cbiLocator");
            locatorItem.Selected = false;

            locatorItem.ImageNext = BaseScreen.images["arrow_right.png"];
            locatorItem.ImageNextPressed = BaseScreen.images["arrow_right_press.png"];


            locatorItem.Text1 = Program.LocatorMenuItemText;
            locatorItem.Color1 = Color.FromArgb(255, 255, 255);
            locatorItem.Font1 = font_t8r;

            locatorItem.Text2 = Program.LocatorMenuItemDescription; 
            locatorItem.Color2 = Color.FromArgb(148, 162, 180);
            locatorItem.Font2 = font_t7r;
            locatorItem.ClickEnabled = true;

            locatorItem.Click += new EventHandler(locatorItem_Click);

            listBox1.Add(locatorItem);


            NextScreenListBoxItem supportItem = new NextScreenListBoxItem("cbi6");
            supportItem.Selected = false;

            supportItem.ImageNext = BaseScreen.images["arrow_right.png"];
            supportItem.ImageNextPressed = BaseScreen.images["arrow_right_press.png"];


            supportItem.Text1 = Program.SupportMenuItemText;
            supportItem.Color1 = Color.FromArgb(255, 255, 255);
            supportItem.Font1 = font_t8r;
            supportItem.ClickEnabled = true;

            supportItem.Click += new EventHandler(supportItem_Click);

            listBox1.Add(supportItem);

           


            NextScreenListBoxItem aboutItem = new NextScreenListBoxItem("cbi4");
            aboutItem.Selected = false;

            aboutItem.ImageNext = BaseScreen.images["arrow_right.png"];
            aboutItem.ImageNextPressed = BaseScreen.images["arrow_right_press.png"];


            aboutItem.Text1 = Program.AboutMenuItemText;
            aboutItem.Color1 = Color.FromArgb(255, 255, 255);
            aboutItem.Font1 = font_t8r;
            aboutItem.ClickEnabled = true;

            aboutItem.Click += new EventHandler(aboutItem_Click);

            listBox1.Add(aboutItem);
            

            listBox1.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);

            this.screenControls.Add(listBox1);

            this.RenderBackground();

            //create timers
            this.timer1 = new Timer();
            this.timer1.Interval = 1000;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            this.timer1.Enabled = true;

            //Handling control's state changes
            Program.Options.OptionsChanged += new EventHandler(Options_OptionsChanged);
        }
        /// <summary>
        /// "HH:mm" shows 14:05 as 14:05, while "t" uses the culture's short time pattern, e.g. 2:05
        /// PM in en-US. The clock label picks up the new pattern on its next tick, within a second.
        /// </summary>
        private void use24hTimeFormatCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            Program.Options.Use24hTimeFormat = use24hTimeFormatCheckBox.CheckBoxchecked;
            if(Program.Options.Use24hTimeFormat)
            {
            	Program.TimeFormat = "HH:mm";
			}
			else
			{
				Program.TimeFormat = "t";
			}
        }
		private void tropicalZodiacCheckBox_CheckedChanged(object sender, EventArgs e)
        {
        	Program.Options.TropicalZodiac = tropicalZodiacCheckBox.CheckBoxchecked;
        }
        
        private void supportItem_Click(object sender, EventArgs e)
        {
            if (this.ParentStack != null)
            {
                this.ParentStack.SwitchToScreen("Support");
            }
        }

        private void manualPositionItem_Click(object sender, EventArgs e)
        {
            if (this.ParentStack != null)
            {
                // Both automatic positioning items are unchecked before the country list opens; if
                // their CheckedChanged handlers run, EnableGps and EnableGsm are cleared in the
                // options too.
                gpsCheckBox.CheckBoxchecked = false;
                gsmCheckBox.CheckBoxchecked = false;
                this.ParentStack.SwitchToScreen("Countries");
            }
        }

        private void aboutItem_Click(object sender, EventArgs e)
        {
            if (this.ParentStack != null)
            {
                this.ParentStack.SwitchToScreen("About");
            }
        }

        /// <summary>
        /// Re-reads detection and enable flags whenever the options change, so an item greys out
        /// when its hardware is not detected and mirrors enable changes made elsewhere.
        /// </summary>
        private void Options_OptionsChanged(object sender, EventArgs e)
        {
            gpsCheckBox.Disabled = !Program.Options.GpsDetected;
            gpsCheckBox.CheckBoxchecked = Program.Options.EnableGps;

            gsmCheckBox.Disabled = !Program.Options.GsmDetected;
            gsmCheckBox.CheckBoxchecked = Program.Options.EnableGsm;
        }

        private void gpsCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            Program.Options.EnableGps = gpsCheckBox.CheckBoxchecked;
        }

                
        private void gsmCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            Program.Options.EnableGsm = gsmCheckBox.CheckBoxchecked;
        }
        private void timer1_Tick(object sender, EventArgs e)
        {
            // Any exception from formatting or the label updates is logged instead of escaping the
            // timer tick.
            try
            {
                timeText.Text = DateTime.Now.ToString(Program.TimeFormat);

                gpsCheckBox.Text2 = "GPS status: Unknown";
            }
            catch (Exception ex)
            {
                SystemLog.Exception(ex);
            }
        }

        private void locatorItem_Click(object sender, EventArgs e)
        {
            if (this.ParentStack != null)
            {
                this.ParentStack.SwitchToScreen("PosMon");
            }
        }

        private void backButton_Click(object sender, EventArgs e)
        {
            if (this.ParentStack != null)
            {
                this.ParentStack.SwitchToScreen("Main");
            }
        }

        /// <summary>
        /// Used by the clock label. Once the window handle exists, Invoke runs the redraw on the UI
        /// thread; before that there is nothing to marshal through, so it runs inline.
        /// </summary>
        private void child_ControlUpdated(object sender, EventArgs e)
        {
            if (this.Created)
                this.Invoke((MethodInvoker)UpdateScreenView);
            else
                UpdateScreenView();
        }

        /// <summary>
        /// Used by the title, back button and list box; follows the same thread rule as
        /// child_ControlUpdated but repaints only the sender's area.
        /// </summary>
        private void child_ControlPartiallyUpdated(object sender, EventArgs e)
        {
            if (this.Created)
                this.Invoke(new EventHandler(UpdateChildView), sender, e);
            else
                UpdateChildView(sender, e);
        }

        public void UpdateScreenView()
        {
            this.Invalidate();
        }

        private void UpdateChildView(object sender, EventArgs e)
        {
            // Copies the sender's bounds from the off-screen buffer to the window at the same
            // position, e.g. (16,46,208,224) for the list box. The sender must be a ScreenControl
            // or the cast throws.
            using (Graphics g = this.CreateGraphics())
            {
                Rectangle r = ((ScreenControl)sender).Bounds;
                g.DrawImage(this.screenRenderInfo.ScrBuffer, r, r, GraphicsUnit.Pixel);
            }
        }

        protected override void RenderBackground()
        {
            // The background image is drawn into the buffer at (0,0) before the base class draws
            // on top of it.
            BaseScreen.images["bg_1.2.png"].Render(this.screenRenderInfo.ScrGraphics, 0, 0);
            
            base.RenderBackground();
        }


        /// <summary>
        /// Each image is stored in BaseScreen.images under its file name. Every key that
        /// InitializeComponent looks up must be loaded here first.
        /// </summary>
        protected void LoadImages()
        {
            LoadImage240x320(@"bg_1.2.png", new Size(240, 320));

            LoadImage240x320(@"button_left_down2.png", new Size(116, 40));
            LoadImage240x320(@"button_left_down2_press.png", new Size(116, 40));

            LoadImage240x320(@"chbox_on.png", new Size(16, 16));
            LoadImage240x320(@"chbox_off.png", new Size(16, 16));
            LoadImage240x320(@"chbox_na.png", new Size(16, 16));

            LoadImage240x320(@"hdots.png", new Size(207, 1));
            LoadImage240x320(@"dotline.png", new Size(223, 1));

            LoadImage240x320(@"arrow_right.png", new Size(5, 9));
            LoadImage240x320(@"arrow_right_press.png", new Size(5, 9));
        }

        private void CreateFonts()
        {
            this.font_t10r = new System.Drawing.Font("tahoma", 10.0F, System.Drawing.FontStyle.Regular);
            this.font_t10b = new System.Drawing.Font("tahoma", 10F, System.Drawing.FontStyle.Bold);
            this.font_t9r = new System.Drawing.Font("tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.font_t9b = new System.Drawing.Font("tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.font_t8r = new System.Drawing.Font("tahoma", 8F, System.Drawing.FontStyle.Regular);
            this.font_t8b = new System.Drawing.Font("tahoma", 8F, System.Drawing.FontStyle.Bold);
            this.font_t7r = new System.Drawing.Font("tahoma", 7F, System.Drawing.FontStyle.Regular);
            this.font_t7b = new System.Drawing.Font("tahoma", 7F, System.Drawing.FontStyle.Bold);
            this.font_t6r = new System.Drawing.Font("tahoma", 6F, System.Drawing.FontStyle.Regular);
            this.font_t6b = new System.Drawing.Font("tahoma", 6F, System.Drawing.FontStyle.Bold);
        }
    }
}
