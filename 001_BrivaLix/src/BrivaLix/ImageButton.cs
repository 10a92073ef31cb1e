using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    ///     Button control class
    /// </summary>
    [Serializable]
    public class ImageButton : ScreenControl
    {
        /// <summary>
        ///     Button image
        /// </summary>
        protected ImageClass image;
        /// <summary>
        ///     Button image on press state
        /// </summary>
        protected ImageClass imagePressed;
        /// <summary>
        ///     State of press
        /// </summary>
        protected bool pressed;
        /// <summary>
        ///     Text placement offset
        /// </summary>
        protected Point textOffset = new Point(0,0);
        /// <summary>
        ///     Flag indicats that button works in toggle mode
        /// </summary>
        protected bool toggle = false;

        /// <summary>
        ///     Default constructor
        /// </summary>
        /// <param name="parent">Parent screen</param>
        /// <param name="x">X coordinate</param>
        /// <param name="y">Y coordinate</param>
        /// <param name="image">Reference to button image</param>
        /// <param name="imagePressed">Reference to button on press state image</param>
        /// <param name="text">Button text</param>
        /// <param name="screenRenderInfo">Screen render information context</param>
        public ImageButton(BaseScreen parent, int x, int y, ImageClass image, ImageClass imagePressed, string text, ScreenRenderInfo screenRenderInfo) : base(parent, false)
        {
            // The bounds take their size from the normal image, so image must be non-null here.
            // The pressed image is drawn at the same origin and plays no part in sizing.
            bounds = new Rectangle(x,y,image.Size.Width, image.Size.Height);
            renderInfo = screenRenderInfo;
            this.image = image;
            this.imagePressed = imagePressed;
            this.text = text;
			horizontalAlignment = StringAlignment.Center;
			verticalAlignment = StringAlignment.Center;
        }

        /// <summary>
        ///     Overridden constructor
        /// </summary>
        /// <param name="parent">Parent screen</param>
        /// <param name="bounds">Controls placement</param>
        /// <param name="screenRenderInfo">Screen render information context</param>
        public ImageButton(BaseScreen parent, Rectangle bounds, ScreenRenderInfo screenRenderInfo) : base(parent, bounds, screenRenderInfo, false)
        {
			// This constructor leaves both images unset. They have to be assigned through Image
			// and ImagePressed before the button has a picture to draw.
			horizontalAlignment = StringAlignment.Center;
			verticalAlignment = StringAlignment.Center;
        }

        /// <summary>
        ///     Overridden constructor
        /// </summary>
        /// <param name="parent">Parent screen</param>
		/// <param name="bounds">Controls placement</param>
        /// <param name="image">Reference to button image</param>
        /// <param name="imagePressed">Reference to button on press state image</param>
        /// <param name="text">Button text</param>
        /// <param name="screenRenderInfo">Screen render information context</param>
		public ImageButton(BaseScreen parent,ImageClass image, ImageClass imagePressed,string text,Rectangle bounds, ScreenRenderInfo screenRenderInfo) : base(parent, bounds, screenRenderInfo, false)
        {
            this.image = image;
            this.imagePressed = imagePressed;
            this.text = text;
			horizontalAlignment = StringAlignment.Center;
			verticalAlignment = StringAlignment.Center;
        }

        /// <summary>
        ///     Gets or sets the pressed state of the control.
        /// </summary>
        public bool Pressed
        {
            get
            {
                return pressed;
            }
            set
            {
                // Only a real change counts, and it redraws only when renderOnPropertyChanged is
                // set. Otherwise the caller has to render.
                if (pressed!=value)
                {
                    pressed = value;
                    if (renderOnPropertyChanged) OnRender();
                }
            }
        }
        /// <summary>
        ///     Gets or sets the check state of the control if it is toggled
        /// </summary>
        public bool Checked
        {
            // Checked reads and writes the same pressed field as Pressed. So in toggle mode the
            // checked state and the pressed image are one and the same.
            get
            {
                return pressed;
            }
            set
            {
                if (pressed != value)
                {
                    pressed = value;
                    if (renderOnPropertyChanged) OnRender();
                }
            }
        }
        /// <summary>
        ///     Gets or sets that the control works in toggle mode
        /// </summary>
        public bool Toggle
        {
            get
            {
                return toggle;
            }
            set
            {
                // Switching modes does not touch pressed. A button left checked keeps drawing its
                // pressed image after toggle is turned off.
                if (toggle != value)
                {
                    toggle = value;
                }
            }
        }
        /// <summary>
        ///     Gets or sets the image of a control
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
                    image = value;
                    if (renderOnPropertyChanged) OnRender();
                }
            }
        }
        /// <summary>
        ///     Gets or sets the image of a control on a pressed state
        /// </summary>
        public ImageClass ImagePressed
        {
            get
            {
                return imagePressed;
            }
            set
            {
                if (imagePressed != value)
                {
                    imagePressed = value;
                    if (renderOnPropertyChanged) OnRender();
                }
            }
        }
        /// <summary>
        ///     Gets or sets the text position offset
        /// </summary>
        public Point TextOffset
        {
            get
            {
                return textOffset;
            }
            set
            {
                if (textOffset!=value)
                {
                    textOffset = value;
                    if (renderOnPropertyChanged) OnRender();
                }
            }
        }

        /// <summary>
        ///     Occurs when button has been clicked
        /// </summary>
        public event EventHandler Click;

        public override void OnRender()
        {
            if (visible)
            {
                // The image is drawn first so that the text lands on top of it.
                if (!pressed)
                    DrawImage(image,bounds.X,bounds.Y,true);
                else
                    DrawImage(imagePressed, bounds.X, bounds.Y, true);
                if (!string.IsNullOrEmpty(text))
                {
                    StringFormat sf = new StringFormat();
					sf.Alignment = horizontalAlignment;
					sf.LineAlignment = verticalAlignment;
                    // The offset is applied to a copy, so the stored bounds stay as they are. For
                    // example, bounds (10,20,100,40) with TextOffset (2,-3) lay the text out in
                    // (12,17,100,40).
                    Rectangle bnds = bounds;
                    bnds.Offset(textOffset);
                    DrawText(text, font, color, false, bnds, sf);
                    sf.Dispose();
                }
                base.OnRender();
            }
        }

        /// <summary>
        /// In toggle mode each press flips the state once, and release never flips it back. Both
        /// paths render directly, whatever renderOnPropertyChanged says.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e)
        {
            if (toggle)
            {
                pressed = !pressed;
                OnRender();
                return;
            }
            pressed = true;
            OnRender();
        }
        /// <summary>
        /// A press that is cancelled rather than released returns a plain button to unpressed
        /// without a click. A toggled state stays as the press left it.
        /// </summary>
        public override void OnMouseReset(MouseEventArgs e)
        {
            if (toggle)
            {
                return;
            }
            pressed = false;
            OnRender();
        }
        /// <summary>
        /// Click is raised on every release in both modes. In toggle mode Checked already holds the
        /// new state when handlers run.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e)
        {
            if (!toggle)
            {
                pressed = false;
                OnRender();
            }
            OnClick();
        }

        /// <summary>
        ///     Virtual procedure for firing the OnClick event.
        /// </summary>
        public virtual void OnClick()
        {
            // The null check keeps an event with no subscribers from throwing.
            if (Click != null) Click(this, new EventArgs());
        }
    }
}
