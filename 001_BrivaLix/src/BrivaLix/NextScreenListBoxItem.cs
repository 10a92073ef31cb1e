/*
 * A list box row that shows one or two lines of text at a fixed left offset and, while clicks are
 * enabled, a next image at its right edge, which switches to a pressed image while the row is
 * held. A press marks the row selected when it has a parent. Mouse-up clears the selection and
 * calls OnClick only if the row was selected, and mouse-reset clears the selection without
 * clicking. Most setters call OnControlUpdated only when the value changes; the margins and
 * alignments do not call it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    public class NextScreenListBoxItem: ListBoxItem
    {
        public NextScreenListBoxItem(string name)
            : base(name)
        {
        }


        /// <summary>
        /// When false, a release calls no OnClick and OnRender draws no next image at all, although
        /// a press still selects the row.
        /// </summary>
        protected bool clickEnabled = true;
        public bool ClickEnabled
        {
            get { return clickEnabled; }
            set
            {
                if (clickEnabled != value)
                {
                    clickEnabled = value;
                    OnControlUpdated();
                }
            }
        }

        protected bool disabled = false;
        public bool Disabled
        {
            get { return disabled; }
            set
            {
                if (disabled != value)
                {
                    disabled = value;
                    OnControlUpdated();
                }
            }
        }

        /// <summary>
        /// Drawn while the row is not selected; a null image means no icon.
        /// </summary>
        protected ImageClass imageNext;
        public ImageClass ImageNext
        {
            get { return imageNext; }
            set
            {
                if (imageNext != value)
                {
                    imageNext = value;
                    OnControlUpdated();
                }
            }
        }

        /// <summary>
        /// Drawn in place of ImageNext while the row is selected; a null image means no icon during
        /// the press.
        /// </summary>
        protected ImageClass imageNextPressed;
        public ImageClass ImageNextPressed
        {
            get { return imageNextPressed; }
            set
            {
                if (imageNextPressed != value)
                {
                    imageNextPressed = value;
                    OnControlUpdated();
                }
            }
        }

        /// <summary>
        /// Text always starts at leftMargin + 10, which is 26 with the default value; changing it
        /// does not call OnControlUpdated.
        /// </summary>
        int leftMargin = 16;
        public int LeftMargin
        {
            get { return leftMargin; }
            set { leftMargin = value; }
        }

        int rightMargin = 30;
        public int RightMargin
        {
            get { return rightMargin; }
            set { rightMargin = value; }
        }

        /// <summary>
        /// First text line, drawn only when it is neither null nor empty.
        /// </summary>
        protected string text1;
        public string Text1
        {
            get { return text1; }
            set
            {
                if (text1 != value)
                {
                    text1 = value;
                    OnControlUpdated();
                }
            }
        }
        protected Font font1;
        public Font Font1
        {
            get { return font1; }
            set
            {
                if (font1 != value)
                {
                    font1 = value;
                    OnControlUpdated();
                }
            }
        }
        protected Color color1;
        public Color Color1
        {
            get { return color1; }
            set
            {
                if (color1 != value)
                {
                    color1 = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        /// Drawn under Text1 only when Text1 is also non-empty.
        /// </summary>
        protected string text2;
        public string Text2
        {
            get { return text2; }
            set
            {
                if (text2 != value)
                {
                    text2 = value;
                    OnControlUpdated();
                }
            }
        }
        protected Font font2;
        public Font Font2
        {
            get { return font2; }
            set
            {
                if (font2 != value)
                {
                    font2 = value;
                    OnControlUpdated();
                }
            }
        }
        protected Color color2;
        public Color Color2
        {
            get { return color2; }
            set
            {
                if (color2 != value)
                {
                    color2 = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        /// Defaults to StringAlignment.Near, the enum's zero value.
        /// </summary>
        protected StringAlignment horizontalAlignment;
        public StringAlignment HorizontalAlignment
        {
            get { return horizontalAlignment; }
            set
            {
                if (horizontalAlignment != value)
                {
                    horizontalAlignment = value;
                }

            }
        }
        protected StringAlignment verticalAlignment = StringAlignment.Center;
        /// <summary>
        /// Same as HorizontalAlignment: no OnControlUpdated call.
        /// </summary>
        public StringAlignment VerticalAlignment
        {
            get { return verticalAlignment; }
            set
            {
                if (verticalAlignment != value)
                {
                    verticalAlignment = value;
                }

            }
        }
        /// <summary>
        /// Selection happens only when the row has a parent; OnRender and OnMouseUp both rely on
        /// this selected state.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e)
        {
            if (parent != null)
            {
                Selected = true;
            }
        }

        /// <summary>
        /// Clears the pressed state when a press is cancelled, so the following mouse-up does not
        /// click.
        /// </summary>
        public override void OnMouseReset(MouseEventArgs e)
        {
            this.Selected = false;
        }

        /// <summary>
        /// Only a release that follows a press on this row clicks. Selected is cleared before
        /// OnClick, so handlers see the row already unselected.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e)
        {
            if (selected)
            {
                Selected = false;
                if (clickEnabled)
                {
                    this.OnClick();
                }
            }
        }

        /// <summary>
        /// Text is drawn first and the icon after it, so where the two overlap the icon covers the
        /// text. Any exception is logged and stops the drawing.
        /// </summary>
        public override void OnRender(Rectangle bounds, ScreenRenderInfo renderInfo)
        {
            try
            {
                StringFormat sf = new StringFormat();
                sf.LineAlignment = this.verticalAlignment;
                sf.Alignment = this.horizontalAlignment;

                int x = 0;
                int y = 0;

                // Draw text

                x = 0;
                y = 0;
                // The text offset does not depend on the icon, which sits at the right edge.
                x = leftMargin + 10;

                if (!string.IsNullOrEmpty(this.text1))
                {
                    if (!string.IsNullOrEmpty(this.text2))
                    {
                        int height1 = (int)renderInfo.ScrGraphics.MeasureString(text1, this.font1).Height;
                        int height2 = (int)renderInfo.ScrGraphics.MeasureString(text2, this.font2).Height;

                        // Same block centring as a two-line row: bounds 60 high with lines of 20
                        // and 15 give y = 11, and the second line starts at 34.
                        y = (bounds.Height - height1 - height2 - 3) / 2;

                        Rectangle textBounds1 = new Rectangle(bounds.X + x, bounds.Y + y, bounds.Width - x - 1, height1);
                        using (SolidBrush brush = new SolidBrush(this.color1))
                            renderInfo.ScrGraphics.DrawString(text1, this.font1, brush, textBounds1, sf);

                        textBounds1 = new Rectangle(bounds.X + x, bounds.Y + y + height1 + 3, bounds.Width - x - 1, height2);
                        using (SolidBrush brush = new SolidBrush(this.color2))
                            renderInfo.ScrGraphics.DrawString(text2, this.font2, brush, textBounds1, sf);
                    }
                    else
                    {
                        int height1 = (int)renderInfo.ScrGraphics.MeasureString(text1, this.font1).Height;

                        y = (bounds.Height - height1) / 2;

                        // The text rectangle reaches to one pixel short of the right edge, so it
                        // spans the area where the icon is drawn.
                        Rectangle textBounds1 = new Rectangle(bounds.X + x, bounds.Y + y, bounds.Width - x - 1, height1);
                        using (SolidBrush brush = new SolidBrush(this.color1))
                            renderInfo.ScrGraphics.DrawString(text1, this.font1, brush, textBounds1, sf);
                    }
                }
                // Disposed before the icon is drawn, because image rendering does not use it.
                sf.Dispose();

                ImageClass image;
                // Draw next item icon
                if (clickEnabled)
                {
                    image = imageNext;

                    // While the row is held, the pressed image replaces the normal one.
                    if (selected)
                    {
                        image = imageNextPressed;
                    }

                    if (image != null)
                    {
                        // Right-aligned with a 5-pixel gap: with bounds 240 wide and a 16-pixel
                        // image, x = 240 - 16 - 5 = 219; the image is also centred vertically like
                        // the text.
                        x = bounds.Width - image.Size.Width - 5;
                        y = (bounds.Height - image.Size.Height) / 2;
                        image.Render(renderInfo.ScrGraphics, bounds.X + x, bounds.Y + y);
                    }
                }
            }
            catch (Exception ex)
            {
                SystemLog.Exception(ex);
            }
        }
    }
}
