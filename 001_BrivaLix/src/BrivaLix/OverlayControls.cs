using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    ///     Overlay controls base class
    /// </summary>
    [Serializable]
    public delegate void OverlayImageAnimationEventHandler(OverlayImageAnimation source, Rectangle bounds);
    /// <summary>
    /// An animation that draws an image straight onto the screen graphics and reports the touched
    /// area through ControlUpdated. LoadBackground and EraseBackground do nothing here, so saving
    /// and restoring what lies under the image is left to derived classes.
    /// </summary>
    [Serializable]
    public class OverlayImageAnimation : AnimationBase
    {
        /// <summary>
        ///     Reference to parent screen
        /// </summary>
        protected BaseScreen parent;
        /// <summary>
        ///     Control name
        /// </summary>
        protected string name;
        /// <summary>
        ///     If true control is redraw automaitclaly after change of any properties
        /// </summary>
        protected bool renderOnPropertyChanged;
        /// <summary>
        ///     Control size
        /// </summary>
        protected Size size;
        /// <summary>
        ///     Control position
        /// </summary>
        protected Point position;
        /// <summary>
        ///     Control position at the previous rendering iteration
        /// </summary>
        protected Point previousPosition;
        /// <summary>
        ///     Control visibility
        /// </summary>
        protected bool visible = true;
        /// <summary>
        ///     Double buffer bitmap
        /// </summary>
        protected Bitmap bkBitmap;
        /// <summary>
        ///     Double buffer graphics
        /// </summary>
        protected Graphics bkGraphics;
        /// <summary>
        ///     DC of double buffer graphics
        /// </summary>
        protected IntPtr bkHdc;
        /// <summary>
        ///     Screen render information context
        /// </summary>
        protected ScreenRenderInfo renderInfo;
        /// <summary>
        ///     Bachkground is copied to the double buffer
        /// </summary>
        protected bool bkSet = false;
        /// <summary>
        ///     Image that depicts overlay object
        /// </summary>
        protected ImageClass image = null;

        /// <summary>
        ///     Default constructor
        /// </summary>
        /// <param name="syncCtrl">Control for synchronization of the animation</param>
        /// <param name="parent">Paren screen</param>
        /// <param name="name">Control name</param>
        /// <param name="sz">Control size</param>
        /// <param name="screenRenderInfo">Screen render information context</param>
        public OverlayImageAnimation(Control syncCtrl,BaseScreen parent,string name,Size sz,ScreenRenderInfo screenRenderInfo):base(name,syncCtrl)
        {
            this.parent = parent;
            size = sz;
            position = new Point(0,0);
            previousPosition = new Point(0,0);
            // The buffer matches the control size at 32 bits per pixel. A 64x48 overlay therefore
            // holds 64*48*4 = 12288 bytes.
            bkBitmap = new Bitmap(sz.Width, sz.Height, PixelFormat.Format32bppRgb);
            bkGraphics = System.Drawing.Graphics.FromImage(bkBitmap);
            // The device context stays acquired for the whole life of the object. While it is
            // held, bkGraphics cannot be used for GDI+ drawing; Dispose gives it back.
            bkHdc = bkGraphics.GetHdc();
            renderInfo = screenRenderInfo;
        }
        /// <summary>
        ///     Dispse all the resources
        /// </summary>
        public override void Dispose()
        {
            // Release order matters: the DC goes back before its Graphics is disposed, and the
            // Graphics before the bitmap under it. Each step is guarded on its own so one failure
            // does not skip the rest.
            base.Dispose();
            try
            {
                bkGraphics.ReleaseHdc(bkHdc);
            }
            catch
            {
            }
            try
            {
                bkGraphics.Dispose();
            }
            catch
            {
            }
            try
            {
                bkBitmap.Dispose();
            }
            catch
            {
            }
        }
        /// <summary>
        ///     Start the control animation
        /// </summary>
        public override void OnStart()
        {
            base.OnStart();
        }
        /// <summary>
        ///     Reset the control animation
        /// </summary>
        public override void OnReset()
        {
            base.OnReset();
        }
        /// <summary>
        ///     Run the control animation on each iteration
        /// </summary>
        public override void OnRun()
        {
            base.OnRun();
        }
        /// <summary>
        ///     Stop the control animation
        /// </summary>
        public override void OnStop()
        {
            base.OnStop();
        }
        /// <summary>
        ///     Gets or sets control position
        /// </summary>
        public Point Position
        {
            get
            {
                return position;
            }
            set
            {
                // The old spot is erased while position still holds the old point. The background
                // under the new point is then loaded, and only then are position and the drawing
                // updated. Assigning position first would hand EraseBackground the new area.
                if (position != value)
                {
                    EraseBackground();
                    LoadBackground(value.X,value.Y);
                    position = value;
                    OnRender();
                }
            }
        }
        /// <summary>
        ///     Gets or sets the control image
        /// </summary>
        public ImageClass Image
        {
            get
            {
                return image;
            }
            set
            {
                if (image != value)
                {
                    // Setting the image does not redraw; the new image shows on the next Position,
                    // MoveTo or Visible change. The size used for ControlUpdated stays the one
                    // given at construction.
                    image = value;
                }
            }
        }
        /// <summary>
        ///     Gets or sets control visibility
        /// </summary>
        public bool Visible
        {
            get
            {
                return visible;
            }
            set
            {
                if (visible != value)
                {
                    visible = value;
                    // Hiding only erases; no ControlUpdated is raised for it. Showing loads the
                    // background at the current position before drawing.
                    if (!visible)
                    {
                        EraseBackground();
                        return;
                    }
                    LoadBackground(position.X, position.Y);
                    OnRender();
                }
            }
        }
        /// <summary>
        ///     Background is refreshed
        /// </summary>
        public event OverlayImageAnimationEventHandler BackgroundRefreshed;
        /// <summary>
        ///     Control has been updated
        /// </summary>
        public event OverlayImageAnimationEventHandler ControlUpdated;

        /// <summary>
        ///     Move control to the new location
        /// </summary>
        /// <param name="x">X coordinate of the new location</param>
        /// <param name="y">Y coordinate of the new location</param>
        public virtual void MoveTo(int x, int y)
        {
            // Unlike the Position setter, MoveTo always runs, even to the same point, which
            // redraws in place.
            EraseBackground();
            LoadBackground(x, y);
            position = new Point(x, y);
            OnRender();
        }
        /// <summary>
        ///     Call the BackgroundRefreshed event
        /// </summary>
        /// <param name="bounds">Bounds of the new background</param>
        public virtual void OnBackgroundRefreshed(Rectangle bounds)
        {
            if (BackgroundRefreshed != null) BackgroundRefreshed(this, bounds);
        }
        /// <summary>
        ///     Call the ControlUpdated event
        /// </summary>
        /// <param name="bounds">Bounds of the updated portion of the screen</param>
        public virtual void OnControlUpdated(Rectangle bounds)
        {
            if (ControlUpdated != null) ControlUpdated(this, bounds);
        }
        /// <summary>
        ///     Render the control
        /// </summary>
        public virtual void OnRender()
        {
            if (visible)
            {
                // The image goes to the screen graphics, not to the double buffer. The reported
                // rectangle uses the fixed control size, not the image size.
                DrawImage(image, position.X, position.Y);
                OnControlUpdated(new Rectangle(position.X, position.Y, size.Width, size.Height));
            }
        }
        /// <summary>
        ///     Load background before rendering
        /// </summary>
        /// <param name="x">X coordinate</param>
        /// <param name="y">Y coordinate</param>
        public virtual void LoadBackground(int x, int y)
        {
        }
        /// <summary>
        ///     Erace background after rendering
        /// </summary>
        public virtual void EraseBackground()
        {
        }
        /// <summary>
        ///     Render the image
        /// </summary>
        /// <param name="image">Reference to image</param>
        /// <param name="x">X coordinate</param>
        /// <param name="y">Y coordinate</param>
        public void DrawImage(ImageClass image, int x, int y)
        {
            if (image != null)
            {
                image.Render(renderInfo.ScrGraphics, x, y);
            }
        }
}
}
