using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    /// A 240x320 screen of a ScreenStack. Its controls draw into the screen's off-screen buffer,
    /// which the screen paints to the window; the screen routes mouse presses to the control under
    /// them. Images are loaded once from the program's embedded resources and shared by all screens.
    /// </summary>
    public class BaseScreen : Control
    {
        /// <summary>
        /// Images by file name, as LoadImage240x320 loaded them.
        /// </summary>
        protected static Dictionary<string, ImageClass> images = new Dictionary<string, ImageClass>();

        protected ScreenRenderInfo screenRenderInfo;
        protected List<ScreenControl> screenControls = new List<ScreenControl>();

        ScreenStack parentStack;
        AnimationEngine animationEngine = new AnimationEngine();
        ScreenControl pressedControl;

        /// <summary>
        /// The screen joins the stack at once, hidden, so that its window is made inside the stack's.
        /// </summary>
        public BaseScreen(ScreenStack parent)
        {
            parentStack = parent;
            Bounds = new Rectangle(0, 0, 240, 320);
            Visible = false;
            parent.Controls.Add(this);
            screenRenderInfo = new ScreenRenderInfo(new Bitmap(240, 320));
            animationEngine.Start();
        }

        public ScreenStack ParentStack
        {
            get { return parentStack; }
        }

        public AnimationEngine AnimationEngine
        {
            get { return animationEngine; }
        }

        /// <summary>
        /// Loads the image from the resource BrivaLix.Resources.240x320.name unless it is loaded
        /// already.
        /// </summary>
        protected void LoadImage240x320(string name, Size size)
        {
            if (!images.ContainsKey(name))
                images.Add(name, new ImageClass("BrivaLix.Resources.240x320." + name, null, size));
        }

        /// <summary>
        /// Called once the buffer holds a new background: each control takes the pixels under it
        /// again. Screens draw their background first and then call this.
        /// </summary>
        protected virtual void RenderBackground()
        {
            foreach (ScreenControl c in screenControls)
                c.OnBackgroundChanged();
        }

        /// <summary>
        /// Draws every control into the buffer and repaints the screen.
        /// </summary>
        public void Render()
        {
            foreach (ScreenControl c in screenControls)
                c.OnRender();
            Invalidate();
        }

        /// <summary>
        /// Called by the stack each time the screen is shown.
        /// </summary>
        public virtual void OnScreenShow()
        {
            Render();
        }

        /// <summary>
        /// A ControlUpdated handler: copies the sender's area of the buffer to the window, on the
        /// window's thread once the window exists.
        /// </summary>
        protected void ChildUpdated(object sender, EventArgs e)
        {
            if (this.Created)
                this.Invoke(new EventHandler(DrawChild), sender, e);
            else
                DrawChild(sender, e);
        }

        void DrawChild(object sender, EventArgs e)
        {
            using (Graphics g = this.CreateGraphics())
            {
                Rectangle r = ((ScreenControl)sender).Bounds;
                g.DrawImage(screenRenderInfo.ScrBuffer, r, r, GraphicsUnit.Pixel);
            }
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            // The buffer covers the whole screen, so there is no background to paint.
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.DrawImage(screenRenderInfo.ScrBuffer, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// A press goes to the topmost control under it, which then gets the moves and the release
        /// while the pointer stays on it. Leaving the control resets it instead.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            pressedControl = null;
            for (int i = screenControls.Count - 1; i >= 0; i--)
            {
                if (screenControls[i].MouseHitTest(e))
                {
                    pressedControl = screenControls[i];
                    pressedControl.OnMouseDown(e);
                    break;
                }
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (pressedControl == null)
                return;
            if (pressedControl.MouseHitTest(e))
            {
                pressedControl.OnMouseMove(e);
            }
            else
            {
                ScreenControl c = pressedControl;
                pressedControl = null;
                c.OnMouseReset(e);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            ScreenControl c = pressedControl;
            pressedControl = null;
            if (c == null)
                return;
            if (c.MouseHitTest(e))
                c.OnMouseUp(e);
            else
                c.OnMouseReset(e);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                animationEngine.Dispose();
                foreach (ScreenControl c in screenControls)
                    c.Dispose();
                screenRenderInfo.ScrGraphics.Dispose();
                screenRenderInfo.ScrBuffer.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
