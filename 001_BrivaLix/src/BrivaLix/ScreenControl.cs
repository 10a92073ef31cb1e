/*
 * Base for drawn controls that live in a screen's shared off-screen buffer rather than in windows
 * of their own. Property setters store a value only when it differs and, if
 * renderOnPropertyChanged is set, call OnRender, which by default just raises ControlUpdated so
 * the owning screen can repaint. A transparent control keeps a copy of the buffer under its bounds
 * in bkBitmap and pastes it back to clear its old drawing. Mouse input reaches subscribers through
 * the OnMouse methods, and MouseHitTest tells whether a point lies on a visible control.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;

namespace BrivaLix {
    public class ScreenControl {
        protected BaseScreen parent;
        protected string name;
        /// <summary>
        /// When false, the setters only store values and the caller has to call OnRender to redraw.
        /// </summary>
        protected bool renderOnPropertyChanged;

        protected Rectangle bounds;
        protected bool visible = true;
        protected ScreenRenderInfo renderInfo;

        protected string text;
        protected Font font;
        protected Color color;
        protected StringAlignment horizontalAlignment;
        protected StringAlignment verticalAlignment;

        protected bool transparent;
        /// <summary>
        /// Snapshot of the buffer under bounds, made only for transparent controls built with
        /// bounds; while it is null every erase method does nothing.
        /// </summary>
        protected Bitmap bkBitmap;

        /// <summary>
        /// Leaves bounds and renderInfo at their defaults and takes no snapshot, so a transparent
        /// control made this way erases nothing.
        /// </summary>
        public ScreenControl(BaseScreen parent, bool transparent) {
            this.parent = parent;
            this.transparent = transparent;
        }
        public ScreenControl(BaseScreen parent, Rectangle bounds, ScreenRenderInfo screenRenderInfo, bool transparent) {
            this.parent = parent;
            this.bounds = bounds;
            this.renderInfo = screenRenderInfo;
            this.transparent = transparent;

            if (this.transparent) {
                // The snapshot is read from renderInfo.ScrBuffer at once, so the buffer must
                // already hold the background; a zero width or height makes the Bitmap constructor
                // throw.
                bkBitmap = new Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppRgb);
                OnBackgroundChanged();
            }
        }

        /// <summary>
        /// Any failure while releasing the snapshot is swallowed, and bkBitmap keeps its reference
        /// afterwards.
        /// </summary>
        public virtual void Dispose() {
            try {
                if (bkBitmap != null) {
                    bkBitmap.Dispose();
                }
            }
            catch { }
        }

        public Rectangle Bounds {
            get { return bounds; }
        }

        public string Name {
            get { return name; }
            set { name = value; }
        }

        public bool Visible {
            get { return visible; }
            set {
                if (visible != value) {
                    visible = value;
                    // Hiding pastes back the saved background (transparent controls only) and
                    // raises ControlUpdated so the screen copies the cleared area to the window;
                    // showing goes through OnRender so a subclass can draw itself.
                    if (!visible) {
                        EraseBackground();
                        OnControlUpdated();
                    }
                    else {
                        OnRender();
                    }
                }
            }
        }

        public string Text {
            get { return text; }
            set {
                if (text != value) {
                    text = value;
                    if (renderOnPropertyChanged) {
                        OnRender();
                    }
                }
            }
        }

        public Font Font {
            get { return font; }
            set {
                // Fonts are compared by reference, so an equal but separate Font instance still
                // counts as a change.
                if (font != value) {
                    font = value;
                    if (renderOnPropertyChanged) {
                        OnRender();
                    }
                }
            }
        }

        public Color Color {
            get { return color; }
            set {
                // Color equality also compares how the color was made, so a named color and the
                // same ARGB value from FromArgb count as different.
                if (color != value) {
                    color = value;
                    if (renderOnPropertyChanged) {
                        OnRender();
                    }
                }
            }
        }

        public StringAlignment HorizontalAlignment {
            get { return horizontalAlignment; }
            set {
                if (horizontalAlignment != value) {
                    horizontalAlignment = value;
                    if (renderOnPropertyChanged) {
                        OnRender();
                    }

                }
            }
        }

        public StringAlignment VerticalAlignment {
            get { return verticalAlignment; }
            set {
                if (verticalAlignment != value) {
                    verticalAlignment = value;
                    if (renderOnPropertyChanged) {
                        OnRender();
                    }
                }
            }
        }

        public event EventHandler ControlUpdated;
        public event MouseEventHandler MouseDown;
        public event MouseEventHandler MouseUp;
        public event MouseEventHandler MouseMove;
        public event MouseEventHandler MouseReset;
        public event MouseEventHandler MouseLeave;
        public event MouseEventHandler MouseEnter;

        /// <summary>
        /// The control is the sender, and the screen in this program uses its Bounds to pick the
        /// area to copy to the window.
        /// </summary>
        public virtual void OnControlUpdated() {
            if (ControlUpdated != null) {
                ControlUpdated(this, new EventArgs());
            }
        }
        public virtual void OnRender() {
            OnControlUpdated();
        }


        public virtual void OnMouseDown(MouseEventArgs e) {
            if (MouseDown != null) {
                MouseDown(this, e);
            }
        }
        public virtual void OnMouseUp(MouseEventArgs e) {
            if (MouseUp != null) {
                MouseUp(this, e);
            }
        }
        public virtual void OnMouseReset(MouseEventArgs e) {
            if (MouseReset != null) {
                MouseReset(this, e);
            }
        }
        public virtual void OnMouseMove(MouseEventArgs e) {
            if (MouseMove != null) {
                MouseMove(this, e);
            }
        }
        public virtual void OnMouseEnter(MouseEventArgs e) {
            if (MouseEnter != null) {
                MouseEnter(this, e);
            }
        }
        public virtual void OnMouseLeave(MouseEventArgs e) {
            if (MouseLeave != null) {
                MouseLeave(this, e);
            }
        }

        /// <summary>
        /// Rectangle.Contains includes the left and top edges but not the right and bottom: bounds
        /// (80, 100, 90, 12) accept x 80–169 and y 100–111.
        /// </summary>
        public virtual bool MouseHitTest(MouseEventArgs e) {
            if (visible && bounds.Contains(new Point(e.X, e.Y))) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Copies the buffer area at bounds into the snapshot's origin; call it again after the
        /// screen background is redrawn so later erasing restores the new background.
        /// </summary>
        public virtual void OnBackgroundChanged() {
            if (transparent && bkBitmap != null) {
                using (Graphics g = Graphics.FromImage(bkBitmap)) {
                    g.DrawImage(renderInfo.ScrBuffer,
                        new Rectangle(0, 0, bounds.Width, bounds.Height),
                        new Rectangle(bounds.X, bounds.Y, bounds.Width, bounds.Height),
                        GraphicsUnit.Pixel
                        );
                }
            }
        }
        public virtual void EraseBackground() {
            if (transparent && bkBitmap != null) {
                renderInfo.ScrGraphics.DrawImage(bkBitmap, new Rectangle(bounds.X, bounds.Y, bkBitmap.Width, bkBitmap.Height));
            }
        }

        /// <summary>
        /// r is in screen coordinates and is shifted by the control's origin: with bounds at (80,
        /// 100), r = (90, 104, 10, 4) reads snapshot area (10, 4, 10, 4).
        /// </summary>
        public virtual void EraseBackground(Rectangle r) {
            if (transparent && bkBitmap != null) {
                renderInfo.ScrGraphics.DrawImage(bkBitmap, r, new Rectangle(r.X - bounds.X, r.Y - bounds.Y, r.Width, r.Height), GraphicsUnit.Pixel);
            }
        }


        public void DrawImage(ImageClass image, int x, int y, bool updateBackground)
        {
            
	        if( image != null)
		        image.Render(renderInfo.ScrGraphics, x, y);
        }

	    public void DrawText( string str, Font font, Color clr, bool updateBackground, int x, int y)
	    {
            try
            {
                // Nothing is drawn or erased for a null or empty string; otherwise the measured
                // size forms the text rectangle, only its top-left corner places the text, and
                // erasing clears the whole control.
                if (!string.IsNullOrEmpty(str))
                {
                    SizeF  sizeStr = renderInfo.ScrGraphics.MeasureString(str, font);
                    Rectangle r = new Rectangle(x, y, (int)sizeStr.Width, (int)(sizeStr.Height));
                    
                    if (updateBackground)
                    {
                        EraseBackground();
                    }

                    using (SolidBrush brush = new SolidBrush(clr))
                        renderInfo.ScrGraphics.DrawString(str, font, brush, r.X, r.Y);
                }
            }
            catch (Exception e)
            {
                SystemLog.Exception(e);
            }
	    }

        public void DrawText(string str, Font font, Color clr, bool updateBackground, Rectangle r, StringFormat sf)
        {
            try{
                // Here erasing happens before the empty check, so empty text with updateBackground
                // set clears the control.
                if (updateBackground)
                {
                    EraseBackground();
                }
                if (!string.IsNullOrEmpty(str))
                {
                    using (SolidBrush brush = new SolidBrush(clr))
                        renderInfo.ScrGraphics.DrawString(str, font, brush, r, sf);
                }
            }
            catch (Exception e)
            {
                SystemLog.Exception(e);
            }
        }
    }
}
