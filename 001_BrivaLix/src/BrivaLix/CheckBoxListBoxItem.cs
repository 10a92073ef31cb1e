/*
 * A list box row that flips a checked state on mouse-up and draws a state icon followed by one or
 * two lines of text. Most visual setters call OnControlUpdated only when the value really changes,
 * so assigning the same value triggers no update. The CheckBoxchecked setter raises CheckedChanged
 * before that update. OnRender picks the icon from the checked and disabled flags, then places the
 * text to the right of the icon and centres it vertically as a block. A press does nothing; the
 * toggle and the optional OnClick both happen on mouse-up.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    public class CheckBoxListBoxItem: ListBoxItem
    {
        public CheckBoxListBoxItem(string name) : base (name)
        {
        }

        /// <summary>
        /// Raised through OnCheckedChanged whenever CheckBoxchecked changes, whether code sets it
        /// or a click toggles it.
        /// </summary>
        public event EventHandler CheckedChanged;

        /// <summary>
        /// When false, a click still toggles the check but does not call OnClick.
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

        /// <summary>
        /// When true, clicks neither toggle nor call OnClick, and imageDisabled is drawn in place
        /// of the checked or unchecked image.
        /// </summary>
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


        protected bool checkBoxchecked = false;
        public bool CheckBoxchecked
        {
            get { return checkBoxchecked; }
            set
            {
                if (checkBoxchecked != value)
                {
                    // The field is stored before the event fires, so CheckedChanged handlers that
                    // read CheckBoxchecked see the new value.
                    checkBoxchecked = value;
                    OnCheckedChanged();
                    OnControlUpdated();
                }
            }
        }

        /// <summary>
        /// A null image means no icon is drawn for that state, and the text then starts at
        /// leftMargin + 10.
        /// </summary>
        protected ImageClass imageChecked;
        public ImageClass ImageChecked
        {
            get { return imageChecked; }
            set
            {
                if (imageChecked != value)
                {
                    imageChecked = value;
                    OnControlUpdated();
                }
            }
        }

        protected ImageClass imageUnchecked;
        public ImageClass ImageUnchecked
        {
            get { return imageUnchecked; }
            set
            {
                if (imageUnchecked != value)
                {
                    imageUnchecked = value;
                    OnControlUpdated();
                }
            }
        }

        protected ImageClass imageDisabled;
        public ImageClass ImageDisabled
        {
            get { return imageDisabled; }
            set
            {
                if (imageDisabled != value)
                {
                    imageDisabled = value;
                    OnControlUpdated();
                }
            }
        }
        /// <summary>
        /// Read only when no icon is drawn; changing it does not call OnControlUpdated.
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
        /// Second line, drawn below Text1 only when Text1 is also non-empty; Text2 alone is not
        /// shown.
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
        /// Like HorizontalAlignment, changing this does not call OnControlUpdated.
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
        /// The event is invoked synchronously, so handlers run before OnControlUpdated in the
        /// setter.
        /// </summary>
        public virtual void OnCheckedChanged()
        {
            if (CheckedChanged != null)
                CheckedChanged(this, new EventArgs());
        }

        /// <summary>
        /// Left empty: a press shows no pressed state, and everything happens on mouse-up.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e)
        {
        }

        /// <summary>
        /// Clears Selected when a press is cancelled, without toggling or clicking.
        /// </summary>
        public override void OnMouseReset(MouseEventArgs e)
        {
            this.Selected = false;
        }

        /// <summary>
        /// The toggle comes before OnClick, so click handlers already see the new checked state.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e)
        {
            if (!disabled)
            {
                CheckBoxchecked = !CheckBoxchecked;
                if (clickEnabled)
                {
                    this.OnClick();
                }
            }
        }

        /// <summary>
        /// Any exception is logged, and drawing stops at the failing step.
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

                // Draw icon

                ImageClass image = imageUnchecked;
                // Disabled is checked last, so it wins over the checked state; if the chosen image
                // is null, no icon is drawn even when the other images are set.
                if (checkBoxchecked)
                {
                    image = imageChecked;
                }
                if (disabled)
                {
                    image = imageDisabled;
                }
                if (image != null)
                {
                    x = 0;
                    // Centres the icon vertically: with bounds 40 high and a 24-pixel image, y =
                    // (40 - 24) / 2 = 8.
                    y = (bounds.Height - image.Size.Height) / 2;
                    image.Render(renderInfo.ScrGraphics, bounds.X + x, bounds.Y + y);
                }

                // Draw text

                x = 0;
                y = 0;
                if (image != null)
                {
                    // Text starts 10 pixels past the icon, for example at x = 34 for a
                    // 24-pixel-wide icon; with no icon and the default margin it starts at 16 + 10
                    // = 26.
                    x = image.Size.Width + 10;
                }
                else
                {
                    x = leftMargin + 10;
                }

                if (!string.IsNullOrEmpty(this.text1))
                {
                    if (!string.IsNullOrEmpty(this.text2))
                    {
                        // MeasureString returns a float height, which the cast truncates.
                        int height1 = (int)renderInfo.ScrGraphics.MeasureString(text1, this.font1).Height;
                        int height2 = (int)renderInfo.ScrGraphics.MeasureString(text2, this.font2).Height;

                        // Centres both lines as one block with a 3-pixel gap: with bounds 60 high
                        // and heights of 20 and 15, y = (60 - 20 - 15 - 3) / 2 = 11, and the
                        // second line starts at 11 + 20 + 3 = 34.
                        y = (bounds.Height - height1 - height2 - 3) / 2;

                        // The width runs from the text start to one pixel short of the right edge
                        // of the bounds.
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

                        // Single line centred: with bounds 40 high and a 20-pixel line, y = 10.
                        y = (bounds.Height - height1) / 2;

                        Rectangle textBounds1 = new Rectangle(bounds.X + x, bounds.Y + y, bounds.Width - x - 1, height1);
                        using (SolidBrush brush = new SolidBrush(this.color1))
                            renderInfo.ScrGraphics.DrawString(text1, this.font1, brush, textBounds1, sf);
                    }
                }
                sf.Dispose();
            }
            catch (Exception ex)
            {
                SystemLog.Exception(ex);
            }
        }
    }
}
