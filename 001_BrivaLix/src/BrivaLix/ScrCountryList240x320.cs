/*
 * Shows a 240x320 screen listing the countries for the device's current GMT offset and highlights
 * the one saved in Options. Tapping a country looks up its coordinates, stores them and the
 * country name in Options, and switches the parent stack to the Options screen. The back button
 * switches to Options without storing anything. A one-second timer refreshes a clock label. Child
 * controls report changes through two handlers: one invalidates the whole window, and the other
 * copies only that control's bounds from the back buffer; both marshal through Invoke once the
 * window handle exists.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;
using CF_GarrozoLib;

namespace BrivaLix
{
    public class ScrCountryList240x320 : BaseScreen
    {
        public ScrCountryList240x320(ScreenStack parent)
            : base(parent)
        {
            // Fonts and images must exist before InitializeComponent, which assigns them to the
            // controls and looks the images up by name.
            CreateFonts();
            LoadImages();
            InitializeComponent();
            Render();
        }

        protected override void Dispose(bool disposing)
        {
            // Stop the clock first so no tick writes to timeText while the screen is being
            // disposed, then release the timer and the fonts.
            timer1.Enabled = false;
            if (disposing)
            {
                timer1.Dispose();
                foreach (Font font in new Font[] { font_t10r, font_t10b, font_t9r, font_t9b, font_t8r, font_t8b, font_t7r, font_t7b, font_t6r, font_t6b })
                    font.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the title, back button, clock and country list, then starts the timer. Only the
        /// clock label uses the full-invalidate handler; the other controls repaint just their own
        /// bounds.
        /// </summary>
        private void InitializeComponent()
        {
            RenderBackground();

            TextLabel lbl1 = new TextLabel(this, new Rectangle(15, 10, 160, 24), screenRenderInfo);            
            lbl1.HorizontalAlignment = StringAlignment.Center;        
            lbl1.Font = this.font_t10b;
            lbl1.Color = Color.FromArgb(147, 161, 179);
            lbl1.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            lbl1.HorizontalAlignment = StringAlignment.Near;
            lbl1.VerticalAlignment = StringAlignment.Center;
            lbl1.Text = Program.SelectYourLocationText;
            this.screenControls.Add(lbl1);

            backButton = new ImageButton(this, 3, 277, images["button_left_down2.png"],
                   images["button_left_down2_press.png"], Program.BackButtonText, screenRenderInfo);         
            backButton.TextOffset = new Point(10, 0);            
            backButton.Color = Color.FromArgb(214, 219, 239);
            backButton.Font = this.font_t10b;
            backButton.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            backButton.Click += new EventHandler(backButton_Click);
            this.screenControls.Add(backButton);

            timeText = new TextLabel(this, new Rectangle(175, 291, 50, 12), screenRenderInfo);
            timeText.HorizontalAlignment = StringAlignment.Near;
            timeText.Font = this.font_t8r; 
            timeText.Color = Color.FromArgb(76, 115, 153);
            timeText.ControlUpdated += new EventHandler(child_ControlUpdated);
            timeText.Text = DateTime.Now.ToString(Program.TimeFormat);
            this.screenControls.Add(timeText);

            listBox1 = new ListBox(this, new Rectangle(16, 46, 208, 224), screenRenderInfo);
            listBox1.DelimiterImage = images["hdots.png"];
            listBox1.ItemHeight = 46;
            listBox1.EnableKineticScroll = false;
          
            List<string> countries = Program.CountryLocationProvider.GetCountries(Program.GetGMTOffset());

            TexttListBoxItem tbi1;            
            foreach (string c in countries)
            {
                tbi1 = new TexttListBoxItem(c);
                tbi1.HorizontalAlignment = StringAlignment.Near;
                tbi1.LeftMargin = 16;
                tbi1.Text = c;               
                if (c == Program.Options.Country)
                {
                    tbi1.Highlighted = true;
                }
                tbi1.Color = Color.FromArgb(148, 162, 180);
                tbi1.SelectedTextColor = Color.FromArgb(255, 255, 255);
                tbi1.HighlightedTextColor = Color.FromArgb(208, 219, 234);
                tbi1.Font = this.font_t8r;
                tbi1.Click += new EventHandler(tbi1_Click);
                listBox1.Add(tbi1);
            }

            listBox1.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            this.screenControls.Add(listBox1);

            RenderBackground();

            timer1 = new System.Windows.Forms.Timer();
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(timer1_Tick);
            timer1.Enabled = true;                        
        }

        public override void OnScreenShow()
        {            
            base.OnScreenShow();                        
        }

        void tbi1_Click(object sender, EventArgs e)
        {
            // Looks up coordinates with the same GMT offset used to fill the list, keyed by the
            // tapped item's text.
            GeoLocation geo = Program.CountryLocationProvider.GetCountryCoordinates(Program.GetGMTOffset(),
                ((TexttListBoxItem)sender).Text);

            Program.Options.SetLocationFromGmtZone(geo.Latitude, geo.Longitude);
            Program.Options.Country = ((TexttListBoxItem)sender).Text;

            if (ParentStack != null)
            {
                ParentStack.SwitchToScreen("Options");
            }

            // Clears every other highlight, so only the items whose text equals the stored country
            // stay highlighted.
            foreach (TexttListBoxItem tbi in listBox1.Items)
            {
                if (tbi.Text == Program.Options.Country)
                {
                    tbi.Highlighted = true;
                }
                else 
                {
                    tbi.Highlighted = false;
                }
            }
        }

        void timer1_Tick(object sender, EventArgs e)
        {
            try
            {
                // The time format chosen in Options, "HH:mm" or "t", the short time of the current
                // culture; a failure is logged so the timer keeps ticking.
                timeText.Text = System.DateTime.Now.ToString(Program.TimeFormat);
            }
            catch (Exception ex)
            {
                SystemLog.Exception(ex);
            }
        }

        void backButton_Click(object sender, EventArgs e)
        {
            if (ParentStack != null)
            {
                ParentStack.SwitchToScreen("Options");
            }
        }

        #region Update the screen
        /// <summary>
        /// Invoke needs a window handle, so before the window is created the repaint runs directly
        /// on the calling thread.
        /// </summary>
        private void child_ControlUpdated(object sender, EventArgs e)
        {
            if (this.Created)
            {
                this.Invoke(new MethodInvoker(this.UpdateScreenView));
            }
            else
            {
                this.UpdateScreenView();
            }            
        }

        private void child_ControlPartiallyUpdated(object sender, EventArgs e)
        {
            if (this.Created)
            {
                this.Invoke(new EventHandler(this.UpdateChildView), new object[] { sender, e});
            }
            else
            {
                this.UpdateChildView(sender, e);
            }
        }

        public void UpdateScreenView()
        {            
            this.Invalidate();
        }

        /// <summary>
        /// Copies the sender's rectangle from the back buffer to the same place on screen. For the
        /// back button at (3, 277), sized 116x40, only that area is redrawn. The sender must be a
        /// ScreenControl.
        /// </summary>
        private void UpdateChildView(object sender, EventArgs e)
        {
            using (Graphics g = this.CreateGraphics())
            {
                Rectangle r = ((ScreenControl)sender).Bounds;              
                g.DrawImage(this.screenRenderInfo.ScrBuffer, r, r, GraphicsUnit.Pixel);
            }
        }
        #endregion

        /// <summary>
        /// Draws the background image at the buffer origin before the base class's background step.
        /// </summary>
        protected override void RenderBackground()
        {
            BaseScreen.images["bg_1.2.png"].Render(
                this.screenRenderInfo.ScrGraphics, 0, 0);
            base.RenderBackground();
        }

        /// <summary>
        /// These names must match the keys that InitializeComponent and RenderBackground read from
        /// the image table.
        /// </summary>
        protected void LoadImages()
        {
            LoadImage240x320("bg_1.2.png", new Size(240, 320));

            LoadImage240x320("button_left_down2.png", new Size(116, 40));
            LoadImage240x320("button_left_down2_press.png", new Size(116, 40));

            LoadImage240x320("chbox_on.png", new Size(16, 16));
            LoadImage240x320("chbox_off.png", new Size(16, 16));
            LoadImage240x320("chbox_na.png", new Size(16, 16));

            LoadImage240x320("dotline.png", new Size(223, 1));
            LoadImage240x320("hdots.png", new Size(207, 1));

            LoadImage240x320("arrow_right.png", new Size(5, 9));
            LoadImage240x320("arrow_right_press.png", new Size(5, 9));
        }

        /// <summary>
        /// Dispose releases all ten fonts, so any font added here must also be added to the array
        /// in Dispose.
        /// </summary>
        private void CreateFonts()
        {
            font_t10r = new Font("tahoma", 10, FontStyle.Regular);
            font_t10b = new Font("tahoma", 10, FontStyle.Bold);
            font_t9r = new Font("tahoma", 9, FontStyle.Regular);
            font_t9b = new Font("tahoma", 9, FontStyle.Bold);
            font_t8r = new Font("tahoma", 8, FontStyle.Regular);
            font_t8b = new Font("tahoma", 8, FontStyle.Bold);          
            font_t7r = new Font("tahoma", 7, FontStyle.Regular);
            font_t7b = new Font("tahoma", 7, FontStyle.Bold);            
            font_t6r = new Font("tahoma", 6, FontStyle.Regular);
            font_t6b = new Font("tahoma", 6, FontStyle.Bold);                      
        }

        // Fonts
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

        //Controls
        private System.Windows.Forms.Timer timer1;
        private ImageButton backButton;
        private ListBox listBox1;
        private TextLabel timeText;
    }
}
