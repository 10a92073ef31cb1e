using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    ///     ListBox control class
    /// </summary>
    [Serializable]
    public class ListBox : ScreenControl
    {
        /// <summary>
        ///     Reference to item delimiter image
        /// </summary>
        protected ImageClass delimiterImage;
        /// <summary>
        ///     Offset of the items within the client area
        /// </summary>
        protected Point offset = new Point(0, 0);
        /// <summary>
        ///     Animation to ble be used with ListBox
        /// </summary>
        protected AnimationBase scrollAnimation;

        /// <summary>
        ///     Flag determines that kinetic scroll is enabled
        /// </summary>
        private bool enableKineticScroll = false;
        /// <summary>
        ///     Flag determines that vertical scrollbar is visible
        /// </summary>
        private bool showVScrollBar = false;
        /// <summary>
        ///     Client area
        /// </summary>
        private Rectangle clientRect;
        /// <summary>
        ///     List of all the items
        /// </summary>
        private List<ListBoxItem> items = new List<ListBoxItem>();
        /// <summary>
        ///     Vertical scrollbar width
        /// </summary>
        private int vScrollBarWidth = 5;
        /// <summary>
        ///     Item height in pixels
        /// </summary>
        protected int itemHeight = 50;
        /// <summary>
        ///     Reference to selected item
        /// </summary>
        private ListBoxItem selectedItem = null;
        /// <summary>
        ///     First position of mouse cursor at the moment of mouse change event
        /// </summary>
        private Point firstPos = new Point(0,0);
        /// <summary>
        ///     Previous position of mouse cursor at the moment of mouse change event
        /// </summary>
        private Point lastPos = new Point(0,0);
        /// <summary>
        ///     Drag mode
        /// </summary>
        private bool dragging = false;
        /// <summary>
        ///     Scroll velocity
        /// </summary>
        private int velocity = 0;

        /// <summary>
        /// The parent screen serves as the Invoke target of the scroll animation, so every glide
        /// step runs on the interface thread. The animation is registered with the parent's engine
        /// once and is not removed here.
        /// </summary>
        public ListBox(BaseScreen parent, Rectangle bounds,ScreenRenderInfo screenRenderInfo) : base(parent, bounds, screenRenderInfo, true) 
        {
            clientRect = bounds;
            scrollAnimation = new AnimationBase("list", parent);
            scrollAnimation.Started += new AnimationEventHandler(scrollAnimation_Started);
            scrollAnimation.Stopped += new AnimationEventHandler(scrollAnimation_Stopped);
            scrollAnimation.Iteration += new AnimationEventHandler(scrollAnimation_Iteration);
            scrollAnimation.State = this;
            parent.AnimationEngine.AddAnimation(scrollAnimation);
        }
        /// <summary>
        ///     Gets or sets client area
        /// </summary>
        public Rectangle ClientRect
        {
            get
            {
                return clientRect;
            }
            set
            {
                clientRect = value;
            }
        }
        /// <summary>
        ///     Gets or sets vertical scrollbar width
        /// </summary>
        public int VScrollBarWidth
        {
            get
            {
                return vScrollBarWidth;
            }
            set
            {
                vScrollBarWidth = value;
            }
        }
        /// <summary>
        ///     Gets or sets vertical scrollbar visibility
        /// </summary>
        public bool ShowVScrollBar
        {
            get
            {
                return showVScrollBar;
            }
            set
            {
                if (showVScrollBar != value)
                {
                    showVScrollBar = value;
                    // The client area is rebuilt from Bounds, less the bar width while the bar is
                    // shown, on every change. This replaces any value set earlier through ClientRect.
                    clientRect = new Rectangle(Bounds.X, Bounds.Y, Bounds.Width - (showVScrollBar ? vScrollBarWidth : 0), Bounds.Height);
                    OnRender();
                }
            }
        }
        /// <summary>
        ///     Gets list of items
        /// </summary>
        public List<ListBoxItem> Items
        {
            get
            {
                return items;
            }
        }
        /// <summary>
        ///     Check and correct alignment of the list
        /// </summary>
        private void CheckListAlignment()
        {
            // Assure that the items are placed in the client area
            if (offset.Y > 0)
            {
                // offset.Y is zero with the first row at the top and negative when scrolled down.
                // A positive value would leave a gap above the first row.
                offset.Y = 0;
                return;
            }
            // The lowest allowed offset puts the last row at the bottom. Say 10 rows of 50 px sit
            // in a 300-px area: at -250 the content end is 250 < 300, so offset becomes 300-500 =
            // -200. A list shorter than the area is pinned to the top instead.
            if ((items.Count * itemHeight + offset.Y) < ClientRect.Height)
            {
                if (items.Count * itemHeight < ClientRect.Height)
                {
                    offset.Y = 0;
                    return;
                }
                offset.Y = ClientRect.Height - items.Count * itemHeight;
            }
        }

        private void scrollAnimation_Stopped(AnimationBase sender)
        {
            // Stopped arrives through Invoke, so the snap-back runs on the interface thread once
            // the glide ends. velocity is zeroed so nothing stale carries into the next start.
            CheckListAlignment();
            velocity = 0;
            OnRender();
        }

        private void scrollAnimation_Started(AnimationBase sender)
        {
        }

        private void scrollAnimation_Iteration(AnimationBase sender)
        {
            // Each step moves by velocity, then divides it by 1.5 with truncation toward zero.
            // From 60 the steps are 60, 40, 26, 17, 11, 7, then velocity 4 stops it, for 161 px in
            // all.
            offset.Y += velocity;
            velocity = (int)(velocity / 1.5);
            // The glide stops early once the first row has moved to within one row height of the
            // bottom. It also stops once less than one row of content is left below the top. The
            // Stopped handler then clamps the offset.
            if (offset.Y > ClientRect.Height - itemHeight)
            {
                sender.Stop();
            }
            if (items.Count * itemHeight + offset.Y < itemHeight)
            {
                sender.Stop();
            }
            // Below 5 px per tick the motion is treated as finished.
            if (Math.Abs(velocity) < 5)
            {
               sender.Stop();
            }
            OnRender();
        }
        /// <summary>
        ///     Gets or sets kinetic scroll mode
        /// </summary>
        public bool EnableKineticScroll
        {
            get
            {
                return enableKineticScroll;
            }
            set
            {
                enableKineticScroll = value;
            }
        }
        /// <summary>
        ///     Add new item to the list
        /// </summary>
        /// <param name="item">Item</param>
        public void Add(ListBoxItem item)
        {
            // Only items added here get this list as parent and a redraw on ControlUpdated. Adding
            // straight to Items skips both. Add itself does not render.
            items.Add(item);
            item.Parent = this;
            item.ControlUpdated += new EventHandler(item_ControlUpdated);
        }
        /// <summary>
        ///     Clear all items
        /// </summary>
        public void Clear()
        {
            // The items are removed, with the list's handlers and the selection, and the list
            // redrawn. The scroll offset keeps its value.
            foreach (ListBoxItem item in items)
                item.ControlUpdated -= new EventHandler(item_ControlUpdated);
            items.Clear();
            selectedItem = null;
            OnRender();
        }

        void item_ControlUpdated(object sender, EventArgs e)
        {
            OnRender();
        }
        /// <summary>
        ///     Gets or sets item delimiter image
        /// </summary>
        public ImageClass DelimiterImage
        {
            get
            {
                return delimiterImage;
            }
            set
            {
                if (delimiterImage != value)
                {
                    delimiterImage = value;
                }
            }
        }
        /// <summary>
        ///     Gets or sets fixed height of the item
        /// </summary>
        public int ItemHeight
        {
            get
            {
                return itemHeight;
            }
            set
            {
                if (itemHeight != value)
                {
                    // A new height takes effect at the next render or alignment; nothing is
                    // redrawn or clamped here.
                    itemHeight = value;
                }
            }
        }
        /// <summary>
        ///     Determines that item with specified index is shown in the list
        /// </summary>
        /// <param name="i">Index of the item in the list</param>
        /// <returns>True when item is visible and false when it is not</returns>
        public bool IsItemVisible(int i)
        {
            // Row i starts at ClientRect.Y + offset.Y + i * itemHeight. With offset -120 and a
            // height of 50, row 2 starts 20 px above the top. It is partly cut off but still
            // counts as visible.
            Rectangle rect = new Rectangle(ClientRect.X, ClientRect.Y + offset.Y, ClientRect.Width, itemHeight);
            rect.Offset(0, itemHeight * i);
            rect.Intersect(ClientRect);
            return !(rect.IsEmpty);
        }

        public override void OnRender()
        {
            if (visible)
            {
                // Rows wholly outside the client area are skipped. Partly shown rows are clipped
                // to their visible part.
                EraseBackground();
                Rectangle rect = new Rectangle(ClientRect.X, ClientRect.Y + offset.Y, ClientRect.Width, itemHeight);
                for (int i = 0; i < items.Count; i++)
                {
                    try
                    {
                        Rectangle intRect = rect;
                        intRect.Intersect(ClientRect);
                        if (!intRect.IsEmpty)
                        {
                            // The clip keeps an item from drawing outside its visible slice. The
                            // item still receives the full row rectangle, so its layout does not
                            // shift as it scrolls out.
                            renderInfo.ScrGraphics.SetClip(intRect);
                            items[i].OnRender(rect, renderInfo);
                            // The delimiter is clipped to the whole client area and centred under
                            // the row's bottom edge. It is left out for a row whose bottom is
                            // within one pixel of the list bottom.
                            renderInfo.ScrGraphics.SetClip(ClientRect);
                            // Render image delimiter
                            if (delimiterImage != null)
                            {
                                if (rect.Bottom + 1 < ClientRect.Bottom)
                                {
                                    int x = (ClientRect.Width - 1 - delimiterImage.Size.Width) / 2;
                                    DrawImage(delimiterImage, rect.X + x, rect.Bottom, false);
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // A failing item is logged and skipped. rect still advances, so the rows
                        // after it keep their places.
                        SystemLog.Exception(e);
                    }
                    rect.Offset(0, itemHeight);
                }
                renderInfo.ScrGraphics.SetClip(Bounds);
                // Render vertical scrollbar
                if (showVScrollBar)
                {
                    int width = 0;
                    int top = 0;
                    try
                    {
                        if (items.Count * itemHeight > 0)
                        {
                            // The bar length scales with the visible share of the content,
                            // Height*Height/content. A 300-px list over 1000 px of rows gives 90
                            // px, capped at the full height when the content is shorter.
                            width = Bounds.Height * Bounds.Height / (items.Count * itemHeight);
                            if (width < 0)
                            {
                                width = 0;
                            }
                            if (width > Bounds.Height)
                            {
                                width = Bounds.Height;
                            }
                            // The position follows the scroll fraction -offset/(content - height).
                            // At offset -350 with 1000 px of content and a height of 300 the
                            // fraction is 0.5, so top is Bounds.Y + 105. Content no taller than
                            // the list divides by 1 instead, with the bar filling the height.
                            top = Bounds.Y + (int)((Bounds.Height - width) *
                                ((double)-offset.Y / Math.Max(1, items.Count * itemHeight - Bounds.Height)));
                            if (top < 0)
                            {
                                top = 0;
                            }
                            if (top > Bounds.Bottom - width)
                            {
                                top = Bounds.Bottom - width;
                            }
                        }
                    }
                    catch
                    {
                    }
                    // The filled strip runs from Bounds.Y to the lower end of the bar, a height of
                    // top - Bounds.Y + width (195 px in the example above). It leaves 2 px of the
                    // bar width as a gap.
                    Rectangle vscrollRect = new Rectangle(Bounds.Right-vScrollBarWidth+2, Bounds.Y, vScrollBarWidth- 2, top - Bounds.Y + width);
                    using (SolidBrush brush = new SolidBrush(Color.FromArgb(42, 66, 96)))
                        renderInfo.ScrGraphics.FillRectangle(brush, vscrollRect);
                }
                // The clip is widened to the parent screen so later drawing is not confined to
                // this list.
                renderInfo.ScrGraphics.SetClip(parent.Bounds);
                base.OnRender();
            }
        }
        /// <summary>
        ///     Gets item at the position specified
        /// </summary>
        /// <param name="pos">Positoin</param>
        /// <returns>Item or null if no item has found</returns>
        private ListBoxItem GetItemAtPos(Point pos)
        {
            // Rows are tested top to bottom and the first hit is returned. A point below the last
            // row or outside the list gives null.
            ListBoxItem retVal = null;
            Rectangle rect = new Rectangle(ClientRect.X, ClientRect.Y + offset.Y, ClientRect.Width, itemHeight);
            for (int i = 0; i < items.Count; i++)
            {
                if (rect.Contains(pos))
                {
                    retVal = items[i];
                    break;
                }
                rect.Offset(0, itemHeight);
            }
            return retVal;
        }

        public override void OnMouseDown(MouseEventArgs e)
        {
            // A running glide is stopped first so the press catches the list. Its Stopped handler
            // aligns the offset before the drag begins.
            dragging = true;
            firstPos = new Point(e.X, e.Y);
            lastPos = new Point(e.X, e.Y);
            if (enableKineticScroll)
            {
                scrollAnimation.Stop();
            }
            ListBoxItem item = GetItemAtPos(new Point(e.X,e.Y));
            if (item != null)
            {
                // The old selection is cleared before the new item gets its press.
                if (selectedItem != null) selectedItem.Selected = false;
                selectedItem = item;
                item.OnMouseDown(e);
            }
            else
            {
                // A press on no row leaves no row to release.
                selectedItem = null;
            }
            base.OnMouseDown(e);
        }
        public override void OnMouseMove(MouseEventArgs e)
        {
            if (dragging)
            {
                // Only the vertical change since the last event is applied. Nothing clamps during
                // the drag, so the list can be pulled past either end until release.
                offset.Y += e.Y - lastPos.Y;
                lastPos = new Point(e.X, e.Y);
            }
            OnRender();
        }
        public override void OnMouseUp(MouseEventArgs e)
        {
            dragging = false;
            // Less than 15 px of vertical travel since the press counts as a tap and goes to the
            // item as a release. Anything longer is a drag, and the item is reset without a click.
            if (Math.Abs(e.Y - firstPos.Y) < 15)
            {
                if (selectedItem != null) selectedItem.OnMouseUp(e);
            }
            else
            {
                if (selectedItem != null)
                {
                    selectedItem.OnMouseReset(e);
                }
                if (enableKineticScroll)
                {
                    // A list shorter than its area has nowhere to glide, so it only snaps back.
                    if ((items.Count * itemHeight) < ClientRect.Height)
                    {
                        CheckListAlignment();
                    }
                    else
                    {
                        // The starting velocity is the whole drag distance, not the speed of the
                        // last move. A 120-px downward drag starts the glide at 120 px per tick in
                        // the same direction.
                        velocity = e.Y - firstPos.Y;
                        scrollAnimation.Start();
                    }
                }
            }
            // Unless a glide has started, whose Stopped handler aligns the list, the offset is
            // clamped at the moment of release.
            if (!scrollAnimation.IsStarted)
            {
                CheckListAlignment();
            }
            OnRender();
            base.OnMouseUp(e);
        }
    }
}
