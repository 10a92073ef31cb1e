using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    ///     List of text items of the list box class
    /// </summary>
    [Serializable]
    public class TexttListBoxItem : ListBoxItem
    {
        /// <summary>
        ///     Item text
        /// </summary>
        protected string text;
        /// <summary>
        ///     Text font
        /// </summary>
        protected Font font;
        /// <summary>
        ///     Text color
        /// </summary>
        protected Color color;
        /// <summary>
        ///     Color of the selected item
        /// </summary>
        protected Color selectedColor;
        /// <summary>
        ///     Color of text at the selected item state
        /// </summary>
        protected Color selectedTextColor;
        /// <summary>
        ///     Color of text at the highlighted state
        /// </summary>
        private Color highlightedTextColor;
        /// <summary>
        ///     Text horizontal alignment
        /// </summary>
        protected StringAlignment horizontalAlignment;
        /// <summary>
        ///     Text vertical alignment
        /// </summary>
        protected StringAlignment verticalAlignment = StringAlignment.Center;
        /// <summary>
        ///     Flag indicats that item is highlighted
        /// </summary>
        private bool highlighted = false;
        /// <summary>
        ///     Flag controls click ability
        /// </summary>
        protected bool clickEnabled = true;
        /// <summary>
        ///     Item left margin
        /// </summary>
        private int leftMargin = 0;
        /// <summary>
        ///     Item right margin
        /// </summary>
        private int rightMargin = 0;

        /// <summary>
        /// A list row that draws a single text, with its color picked from the item state.
        /// </summary>
        public TexttListBoxItem(string name) : base(name)
        {
        }
        /// <summary>
        ///     Gets or sets text
        /// </summary>
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                // Font, alignment and margin setters raise no ControlUpdated, so the list does not
                // redraw for them. The text, color, highlight and click setters do.
                if (text != value)
                {
                    text = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        ///     Gets or sets text font
        /// </summary>
        public Font Font
        {
            get
            {
                return font;
            }
            set
            {
                if (font != value)
                {
                    font = value;
                }
            }
        }
        /// <summary>
        ///     Gets or sets text color
        /// </summary>
        public Color Color
        {
            get
            {
                return color;
            }
            set
            {
                if (color != value)
                {
                    color = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        ///     Gets or sets backgroud color for the selected item mode
        /// </summary>
        public Color SelectedColor
        {
            get
            {
                return selectedColor;
            }
            set
            {
                if (selectedColor != value)
                {
                    selectedColor = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        ///     Gets or sets text color for the selected item mode
        /// </summary>
        public Color SelectedTextColor
        {
            get
            {
                return selectedTextColor;
            }
            set
            {
                if (selectedTextColor != value)
                {
                    selectedTextColor = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        ///     Gets or sets highlighted state of the item
        /// </summary>
        public bool Highlighted
        {
            get
            {
                return highlighted;
            }
            set
            {
                if (highlighted != value)
                {
                    highlighted = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        ///     Gets or sets text color for the highlighted item state
        /// </summary>
        public Color HighlightedTextColor
        {
            get
            {
                return highlightedTextColor;
            }
            set
            {
                if (highlightedTextColor != value)
                {
                    highlightedTextColor = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        ///     Gets or sets left margin of the item
        /// </summary>
        public int LeftMargin
        {
            get
            {
                return leftMargin;
            }
            set
            {
                leftMargin = value;
            }
        }
        /// <summary>
        ///     Gets or sets right margin of the item
        /// </summary>
        public int RightMargin
        {
            get
            {
                return rightMargin;
            }
            set
            {
                rightMargin = value;
            }
        }
        /// <summary>
        ///     Gets or sets horizontal alignment of text
        /// </summary>
        public StringAlignment HorizontalAlignment
        {
            get
            {
                return horizontalAlignment;
            }
            set
            {
                if (horizontalAlignment != value)
                {
                    horizontalAlignment = value;
                }
            }
        }
        /// <summary>
        ///     Gets or sets vertical alignment of text
        /// </summary>
        public StringAlignment VerticalAlignment
        {
            get
            {
                return verticalAlignment;
            }
            set
            {
                if (verticalAlignment != value)
                {
                    verticalAlignment = value;
                }
            }
        }
        /// <summary>
        ///     Gets or sets click enable mode
        /// </summary>
        public bool ClickEnabled
        {
            get
            {
                return clickEnabled;
            }
            set
            {
                if (clickEnabled != value)
                {
                    clickEnabled = value;
                    OnControlUpdated();
                }
            }
        }

        public override void OnMouseDown(MouseEventArgs e)
        {
            // The press selects the item; a reset clears the selection without a click.
            Selected = true;
        }
        public override void OnMouseReset(MouseEventArgs e)
        {
            Selected = false;
        }
        public override void OnMouseUp(MouseEventArgs e)
        {
            // A release clicks only if the press left the item selected. A release after
            // OnMouseReset does nothing. With clickEnabled off, the release still clears the
            // selection.
            if (selected)
            {
                Selected = false;
                if (clickEnabled) OnClick();
            }
        }

        public override void OnRender(Rectangle bounds, ScreenRenderInfo renderInfo)
        {
            // Set drawing alignment
            StringFormat sf = new StringFormat();
            sf.LineAlignment = verticalAlignment;
            sf.Alignment = horizontalAlignment;
            // Correct item boundaries
            Rectangle rect = new Rectangle(bounds.X + leftMargin, bounds.Y, bounds.Width - (leftMargin + rightMargin),bounds.Height);
            Color clr = color;
            // Selected beats highlighted, which beats the normal color.
            if (highlighted) clr = highlightedTextColor;
            if (selected) clr = selectedTextColor;
            using (SolidBrush brush = new SolidBrush(clr))
                renderInfo.ScrGraphics.DrawString(text, font, brush, rect, sf);
            sf.Dispose();
        }
    }
}
