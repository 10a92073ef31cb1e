using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    /// One row of a ListBox. The list hands it the mouse events of its row and the row's rectangle
    /// to render into; the row raises ControlUpdated when it needs to be drawn again.
    /// </summary>
    public class ListBoxItem
    {
        protected string name;
        protected ListBox parent;
        protected bool selected;

        public ListBoxItem(string name)
        {
            this.name = name;
        }

        /// <summary>
        /// Set by ListBox.Add.
        /// </summary>
        public ListBox Parent
        {
            get { return parent; }
            set { parent = value; }
        }

        public bool Selected
        {
            get { return selected; }
            set
            {
                if (selected != value)
                {
                    selected = value;
                    OnControlUpdated();
                }
            }
        }

        public event EventHandler ControlUpdated;
        public event EventHandler Click;

        public virtual void OnControlUpdated()
        {
            if (ControlUpdated != null)
                ControlUpdated(this, new EventArgs());
        }

        public virtual void OnClick()
        {
            if (Click != null)
                Click(this, new EventArgs());
        }

        public virtual void OnMouseDown(MouseEventArgs e)
        {
        }

        public virtual void OnMouseUp(MouseEventArgs e)
        {
        }

        public virtual void OnMouseReset(MouseEventArgs e)
        {
        }

        /// <summary>
        /// bounds is the row in buffer coordinates; the list has already clipped drawing to its
        /// visible part.
        /// </summary>
        public virtual void OnRender(Rectangle bounds, ScreenRenderInfo renderInfo)
        {
        }
    }
}
