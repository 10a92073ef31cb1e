using System.Drawing;

namespace BrivaLix
{
    /// <summary>
    /// Text drawn over the screen's background in the control's bounds, with the control's font,
    /// color and alignment. A new text, font or color redraws it at once, restoring the background
    /// under the old text first.
    /// </summary>
    public class TextLabel : ScreenControl
    {
        public TextLabel(BaseScreen parent, Rectangle bounds, ScreenRenderInfo screenRenderInfo) :
            base(parent, bounds, screenRenderInfo, true)
        {
            renderOnPropertyChanged = true;
        }

        public override void OnRender()
        {
            if (visible)
            {
                StringFormat sf = new StringFormat();
                sf.Alignment = horizontalAlignment;
                sf.LineAlignment = verticalAlignment;
                DrawText(text, font, color, true, bounds, sf);
                sf.Dispose();
                base.OnRender();
            }
        }
    }
}
