/*
 * A list item for a support page that draws support text, a site link, a second text line and an
 * e-mail link at fixed vertical offsets. Mouse-down inside a link's hit band sets that link's
 * selected flag and asks for a redraw, and OnRender then paints it white instead of blue. Mouse-up
 * on a selected link clears its flag, redraws it, and starts iexplore.exe with the link's address.
 * Mouse reset clears the flags without opening anything. The hit bands in OnMouseDown reuse the
 * offsets of the rectangles in OnRender, so a layout change needs both.
 */
#region Program Usings

using System;
using System.Linq;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using BrivaLix.AstroPlanetsLib;

#endregion

namespace BrivaLix
{
    public class SupportListBoxItem : ListBoxItem
    {
        /// <summary>
        /// Pressed state of the site and e-mail links: set on mouse-down, cleared on mouse-up or
        /// reset, and read by OnRender to choose the link color.
        /// </summary>
        bool uriSelected = false;
        bool uri2Selected = false;
        bool emailSelected = false;

        Font textSupportFont;
        Font uriFont;
        Font versionFont;
        Font supportTextFont;
        Font eMailFont;
        Font licenseFont;


        public SupportListBoxItem(string name)
            :
            base(name)
        {
            CreateFonts();
        }

        public override void OnMouseDown(System.Windows.Forms.MouseEventArgs e)
        {
            if (parent != null)
            {
                // The site link's hit band is 32 px tall and starts 50 px below the parent's top,
                // so it spans 50–82. That covers the link text drawn at 60–74 when the item starts
                // at the parent's top.
                Rectangle selectionRect = new Rectangle(parent.Bounds.X, parent.Bounds.Y + 50, parent.Bounds.Width, 32);
                if (selectionRect.Contains(new Point(e.X, e.Y)))
                {
                    this.uriSelected = true;
                    this.OnControlUpdated();
                }
				// The e-mail band starts at 50+10+12+10+12 = 94 and runs to 126, covering the
				// e-mail text drawn at 104–118. The two bands do not overlap, so one press selects
				// at most one link.
				selectionRect = new Rectangle(parent.Bounds.X, parent.Bounds.Y +50 +10 +12 +10 +12, parent.Bounds.Width, 32);
                if (selectionRect.Contains(new Point(e.X, e.Y)))
                {
                    this.emailSelected = true;
                    this.OnControlUpdated();
                }
            }
            base.OnMouseDown(e);
        }

        public override void OnMouseUp(System.Windows.Forms.MouseEventArgs e)
        {
            if (this.uriSelected)
            {
                try
                {
                    // The flag is cleared and the link redrawn before the launch, so the highlight
                    // goes away even if Process.Start throws. The empty catch keeps a failed
                    // launch inside this handler.
                    this.uriSelected = false;
                    this.OnControlUpdated();

					System.Diagnostics.Process.Start("iexplore.exe", Program.SupportSiteUrl);
                }
                catch 
                {
                }
            }
            if (this.emailSelected)
            {
            	try
                {
                   this.emailSelected = false;
                   this.OnControlUpdated();
                   
                    System.Diagnostics.Process.Start("iexplore.exe", Program.SupportEMailUrl);
                }
                catch 
                {
                }
            }
            base.OnMouseUp(e);
        }

        /// <summary>
        /// Unlike OnMouseUp, this clears the pressed flags and redraws without opening any link.
        /// </summary>
        public override void OnMouseReset(System.Windows.Forms.MouseEventArgs e)
        {
            if (this.uriSelected)
            {
                this.uriSelected = false;
                this.OnControlUpdated();
            }
            if (this.emailSelected)
            {
                this.emailSelected = false;
                this.OnControlUpdated();
            }
            base.OnMouseReset(e);
        }

        private void CreateFonts()
        {
            this.textSupportFont = new Font("tahoma", 8f, FontStyle.Regular);
            this.uriFont = new Font("tahoma", 9f, FontStyle.Underline);
            this.versionFont = new Font("tahoma", 9f, FontStyle.Bold);
            this.supportTextFont = new Font("tahoma", 8f, FontStyle.Regular);
            this.eMailFont = new Font("tahoma", 9f, FontStyle.Underline);
            this.licenseFont = new Font("tahoma", 8f, FontStyle.Regular);
        }

        /// <summary>
        /// Draws four stacked blocks at bounds.Y offsets 0 (support text, 50 high), 60 (site link,
        /// 14), 82 (second text, 12) and 104 (e-mail link, 14).
        /// </summary>
        public override void OnRender(Rectangle bounds, ScreenRenderInfo renderInfo)
        {
        	StringFormat sSupportText = new StringFormat();
            sSupportText.LineAlignment = StringAlignment.Near;
            sSupportText.Alignment = StringAlignment.Near;
            // NoClip lets plain text run past its rectangle. The link formats use no flags, so
            // each link is clipped to its 14-px row.
            sSupportText.FormatFlags = StringFormatFlags.NoClip;

            string text;
            Rectangle rectSupportText = new Rectangle(bounds.X, bounds.Y, bounds.Width, 50);
            
            text =  Program.SupportText;
            
            using (SolidBrush brush = new SolidBrush(Color.FromArgb(148, 162, 180)))
                renderInfo.ScrGraphics.DrawString(text, this.licenseFont, brush, rectSupportText, sSupportText);



            StringFormat sUrlText = new StringFormat();
            sUrlText.LineAlignment = StringAlignment.Center;
            sUrlText.Alignment = StringAlignment.Center;
            sUrlText.FormatFlags = 0;

            Rectangle rectUrlText = new Rectangle(bounds.X, bounds.Y + 50 + 10, bounds.Width, 14);
            text = Program.SupportSiteText;
            // A pressed link is drawn white and an idle one blue.
            if (this.uriSelected)
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(255, 255, 255)))
                    renderInfo.ScrGraphics.DrawString(text, this.uriFont, brush, rectUrlText, sUrlText);
            }
            else
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(51, 153, 204)))
                    renderInfo.ScrGraphics.DrawString(text, this.uriFont, brush, rectUrlText, sUrlText);
            }

        	StringFormat sSupportText2 = new StringFormat();
            sSupportText2.LineAlignment = StringAlignment.Near;
            sSupportText2.Alignment = StringAlignment.Near;
            sSupportText2.FormatFlags = StringFormatFlags.NoClip;

            Rectangle rectSupportText2 = new Rectangle(bounds.X, bounds.Y + 50 + 10 + 12 + 10, bounds.Width, 12);
            text = Program.SupportText2;
            using (SolidBrush brush = new SolidBrush(Color.FromArgb(148, 162, 180)))
                renderInfo.ScrGraphics.DrawString(text, this.supportTextFont, brush, rectSupportText2, sSupportText2);


            StringFormat sEMailText = new StringFormat();
            sEMailText.LineAlignment = StringAlignment.Center;
            sEMailText.Alignment = StringAlignment.Center;
            sEMailText.FormatFlags = 0;

            Rectangle rectEMailText = new Rectangle(bounds.X, bounds.Y + 50 + 10 +12 +10 +12 +10, bounds.Width, 14);
            text = Program.SupportEMailText;
            if (this.emailSelected)
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(255, 255, 255)))
                    renderInfo.ScrGraphics.DrawString(text, this.eMailFont, brush, rectEMailText, sEMailText);
            }
            else
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(51, 153, 204)))
                    renderInfo.ScrGraphics.DrawString(text, this.eMailFont, brush, rectEMailText, sEMailText);
            }
            // The four StringFormat objects are created on each render and released here.
            sSupportText.Dispose();
            sUrlText.Dispose();
            sSupportText2.Dispose();
            sEMailText.Dispose();
        }
    }
}
