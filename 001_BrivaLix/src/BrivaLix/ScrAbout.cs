/*
 * Builds a 240x320 About screen on top of BaseScreen. The constructor creates the fonts and images
 * first, then InitializeComponent adds a title, a back button, a clock label and a one-item list
 * box to screenControls, and Render is called last. Controls report changes through
 * ControlUpdated: the clock makes the whole window invalidate, while the others copy only their
 * own bounds from the shared off-screen buffer in screenRenderInfo to the window. A one-second
 * Forms timer refreshes the clock, and the back button asks the parent stack for the "Options"
 * screen. AboutListBoxItem draws the about text and two link lines, highlights a link while it is
 * pressed, and opens it in iexplore.exe on release.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading;
using System.Diagnostics;
using Microsoft.WindowsMobile.Samples.Location;

namespace BrivaLix
{
    public class ScrAbout240x320 : BaseScreen
    {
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

        System.Windows.Forms.Timer timer1;

        ImageButton backButton;
        ListBox listBox1;
        TextLabel timeText;

        /// <summary>
        /// The order matters: InitializeComponent uses the fonts and looks images up by the names
        /// LoadImages loads, so CreateFonts and LoadImages must run before it.
        /// </summary>
        public ScrAbout240x320(ScreenStack parent)
            :base(parent)
        {
            CreateFonts();
            LoadImages();
            InitializeComponent();
            Render();
        }

        /// <summary>
        /// Stops the clock so Tick no longer writes to timeText once the screen is disposed, and
        /// releases the timer and the fonts.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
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
        /// Every control here draws through screenRenderInfo and is added to screenControls. Only
        /// timeText is hooked to child_ControlUpdated, which repaints the whole window; the title,
        /// back button and list box use child_ControlPartiallyUpdated, which repaints just their
        /// bounds. The list item is 220 px high inside a 219 px tall box. The timer is created and
        /// enabled last, after timeText exists, because its Tick writes to it.
        /// </summary>
        private void InitializeComponent()
        {
            RenderBackground();

            TextLabel titleLabel = new TextLabel(this, new Rectangle(15, 10, 180, 24), screenRenderInfo);
            titleLabel.HorizontalAlignment = StringAlignment.Center;
            titleLabel.Font = font_t10b;
            titleLabel.Color = Color.FromArgb(147, 161, 179);
            titleLabel.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            titleLabel.HorizontalAlignment = StringAlignment.Near;
            titleLabel.VerticalAlignment = StringAlignment.Center;
            titleLabel.Text = Program.ProgramTitle;
            screenControls.Add(titleLabel);

            backButton = new ImageButton(this, 3, 277, images["button_left_down2.png"], images["button_left_down2_press.png"],
                Program.BackButtonText, screenRenderInfo);
            backButton.TextOffset = new Point(10, 0);
            backButton.Color = Color.FromArgb(214, 219, 239);
            backButton.Font = font_t10b;
            backButton.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            backButton.Click += new EventHandler(backButton_Click);
            screenControls.Add(backButton);

            timeText = new TextLabel(this, new Rectangle(175, 291, 50, 12), screenRenderInfo);
            timeText.HorizontalAlignment = StringAlignment.Near;
            timeText.Font = font_t8r;
            timeText.Color = Color.FromArgb(76, 115, 153);
            timeText.ControlUpdated += new EventHandler(child_ControlUpdated);
            timeText.Text = DateTime.Now.ToString(Program.TimeFormat);
            screenControls.Add(timeText);

            listBox1 = new ListBox(this, new Rectangle(15, 56, 210, 219), screenRenderInfo);
            listBox1.ItemHeight = 220;
            listBox1.DelimiterImage = null;
            AboutListBoxItem li = new AboutListBoxItem("tbi1");
            listBox1.Add(li);
            listBox1.ControlUpdated += new EventHandler(child_ControlPartiallyUpdated);
            screenControls.Add(listBox1);

            RenderBackground();

            timer1 = new System.Windows.Forms.Timer();
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(timer1_Tick);
            timer1.Enabled = true;
        }

        /// <summary>
        /// A Forms timer ticks on the UI thread every 1000 ms. The time format chosen in Options,
        /// "HH:mm" or the short time pattern "t", shows minutes, so the visible text changes at
        /// most once a minute.
        /// </summary>
        void timer1_Tick(object sender, EventArgs e)
        {
            try
            {
                timeText.Text = DateTime.Now.ToString(Program.TimeFormat);
            }
            catch (Exception ex)
            {
                // A formatting exception is logged, and the clock keeps its previous text until
                // the next tick.
                SystemLog.Exception(ex);
            }
        }

        private void backButton_Click(object sender, EventArgs e)
        {
            // With no parent stack, the button click does nothing.
            if (ParentStack != null)
                ParentStack.SwitchToScreen("Options");
        }

        private void child_ControlUpdated(object sender, EventArgs e)
        {
            // Once the window exists, Invoke runs the repaint on the UI thread. Before that, for
            // example while the constructor is still adding controls, the repaint runs directly on
            // the calling thread.
            if (this.Created)
                this.Invoke(new MethodInvoker(UpdateScreenView));
            else
                UpdateScreenView();
        }

        private void child_ControlPartiallyUpdated(object sender, EventArgs e)
        {
            // The sender is passed through so UpdateChildView knows which control's rectangle to
            // copy.
            if (this.Created) this.Invoke(new EventHandler(UpdateChildView), sender, e);
            else UpdateChildView(sender, e);
        }


        public void UpdateScreenView()
        {
            this.Invalidate();
        }


        private void UpdateChildView(object sender, EventArgs e)
        {
            // The source and destination rectangles are the same, so the buffer and the window
            // share one coordinate system. The sender must be a ScreenControl, or the cast throws.
            using (Graphics g = this.CreateGraphics())
            {
                Rectangle r = ((ScreenControl)sender).Bounds;
                g.DrawImage(screenRenderInfo.ScrBuffer, r, r, GraphicsUnit.Pixel);
            }
        }

        protected override void RenderBackground()
        {
            // The background is drawn at the origin first, so anything the base class draws lands
            // on top of it.
            images["bg_1.2.png"].Render(screenRenderInfo.ScrGraphics, 0, 0);
            base.RenderBackground();
        }

        #region Render_impl

        protected void LoadImages()
        {
            // These names are the keys that InitializeComponent and RenderBackground look up in
            // images.
            LoadImage240x320("bg_1.2.png", new Size(240, 320));
            LoadImage240x320("button_left_down2.png", new Size(116, 40));
            LoadImage240x320("button_left_down2_press.png", new Size(116, 40));
            LoadImage240x320("dotline.png", new Size(223, 1));
            LoadImage240x320("arrow_right.png", new Size(5, 9));
            LoadImage240x320("arrow_right_press.png", new Size(5, 9));
        }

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
        #endregion

    }

    public class AboutListBoxItem : ListBoxItem
    {
        bool uriSelected;
        bool uri2Selected;
        bool emailSelected;

        Font textAboutFont;
        Font uriFont;
        Font versionFont;
        Font supportTextFont;
        Font eMailFont;
        Font licenseFont;

        public AboutListBoxItem(string name)
            : base(name)
        {
            CreateFonts();
        }

        /// <summary>
        /// Hit bands are measured from the list box's bounds, and the mouse point is compared
        /// against them directly. The site band covers y+40 to y+72. The payment band starts at
        /// 40+10+12+10+60 = y+132 and ends at y+164. These bands cover the link text OnRender draws
        /// at y+50 to y+64 and at y+142 to y+156.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e)
        {
            if (parent != null)
            {
                Rectangle r;
                r = new Rectangle(parent.Bounds.X, parent.Bounds.Y + 40, parent.Bounds.Width, 32);
                if (r.Contains(new Point(e.X, e.Y)))
                {
                    uriSelected = true;
                    OnControlUpdated();
                }

                r = new Rectangle(parent.Bounds.X, parent.Bounds.Y + 40 + 10 + 12 + 10 + 60, parent.Bounds.Width, 32);
                if (r.Contains(new Point(e.X, e.Y)))
                {
                    uri2Selected = true;
                    OnControlUpdated();
                }
            }
            base.OnMouseDown(e);
        }

        /// <summary>
        /// Only the flag is checked, so the link opens wherever the release happens. The highlight
        /// is cleared and a redraw requested before Process.Start, so the highlight goes away even
        /// when launching fails and the empty catch swallows the error.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e)
        {
            if (uriSelected)
            {
                try
                {
                    uriSelected = false;
                    OnControlUpdated();
                    Process.Start("iexplore.exe", Program.AboutSiteUrl);
                }
                catch { }
            }

            if (uri2Selected)
            {
                try
                {
                    uri2Selected = false;
                    OnControlUpdated();
                    Process.Start("iexplore.exe", Program.AboutPaimentUrl);

                }
                catch { }
            }
            base.OnMouseUp(e);
        }

        /// <summary>
        /// Clears any pressed link without opening it, and requests one redraw for each flag that
        /// was set.
        /// </summary>
        public override void OnMouseReset(MouseEventArgs e)
        {
            if (uriSelected)
            {
                uriSelected = false;
                OnControlUpdated();
            }

            if (uri2Selected)
            {
                uri2Selected = false;
                OnControlUpdated();
            }

            if (emailSelected)
            {
                emailSelected = false;
                OnControlUpdated();
            }
            base.OnMouseReset(e);
        }

        private void CreateFonts()
        {
            textAboutFont = new Font("tahoma", 8, FontStyle.Regular);
            uriFont = new Font("tahoma", 9, FontStyle.Underline);
            versionFont = new Font("tahoma", 9, FontStyle.Bold);
            supportTextFont = new Font("tahoma", 8, FontStyle.Regular);
            eMailFont = new Font("tahoma", 9, FontStyle.Underline);
            licenseFont = new Font("tahoma", 8, FontStyle.Regular);
        }

        #region Render
        /// <summary>
        /// Draws from bounds.Y: the about text from 0 to 40, the site link centred at 50 to 64, the
        /// payment text at 72 to 132, and the payment link at 142 to 156. Each link is white while
        /// pressed and blue otherwise. The two text blocks use NoClip, so long text can run past
        /// their 40 and 60 px rectangles.
        /// </summary>
        public override void OnRender(Rectangle bounds, ScreenRenderInfo renderInfo)
        {
            StringFormat fmt = new StringFormat();
            fmt.LineAlignment = StringAlignment.Near;
            fmt.Alignment = StringAlignment.Near;
            fmt.FormatFlags = StringFormatFlags.NoClip;
            string txt;
            Rectangle rect = new Rectangle(bounds.X, bounds.Y, bounds.Width, 40);
            txt = Program.AboutText;
            using (SolidBrush brush = new SolidBrush(Color.FromArgb(148, 162, 180)))
                renderInfo.ScrGraphics.DrawString(txt, textAboutFont, brush, rect, fmt);
            // The link lines are centred and drop NoClip, so they stay inside their 14 px
            // rectangles.
            fmt.LineAlignment = StringAlignment.Center;
            fmt.Alignment = StringAlignment.Center;
            fmt.FormatFlags = 0;
            rect = new Rectangle(bounds.X, bounds.Y + 40 + 10, bounds.Width, 14);
            txt = Program.AboutSiteText;
            if (uriSelected)
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(255, 255, 255)))
                    renderInfo.ScrGraphics.DrawString(txt, uriFont, brush, rect, fmt);
            }
            else
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(51, 153, 204)))
                    renderInfo.ScrGraphics.DrawString(txt, uriFont, brush, rect, fmt);
            }
            fmt.Dispose();
            fmt = new StringFormat();
            fmt.LineAlignment = StringAlignment.Near;
            fmt.Alignment = StringAlignment.Near;
            fmt.FormatFlags = StringFormatFlags.NoClip;
            // The shareware text and the payment link follow in the bands OnMouseDown gives.
            rect = new Rectangle(bounds.X, bounds.Y + 40 + 10 + 12 + 10, bounds.Width, 60);
            txt = Program.AboutPaiment;
            using (SolidBrush brush = new SolidBrush(Color.FromArgb(148, 162, 180)))
                renderInfo.ScrGraphics.DrawString(txt, textAboutFont, brush, rect, fmt);
            fmt.LineAlignment = StringAlignment.Center;
            fmt.Alignment = StringAlignment.Center;
            fmt.FormatFlags = 0;
            rect = new Rectangle(bounds.X, bounds.Y + 40 + 10 + 12 + 10 + 60 + 10, bounds.Width, 14);
            txt = Program.AboutPaimentText;
            if (uri2Selected)
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(255, 255, 255)))
                    renderInfo.ScrGraphics.DrawString(txt, uriFont, brush, rect, fmt);
            }
            else
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(51, 153, 204)))
                    renderInfo.ScrGraphics.DrawString(txt, uriFont, brush, rect, fmt);
            }
            fmt.Dispose();
        }
        #endregion

    }
}
