using System.Drawing;

namespace BrivaLix
{
    /// <summary>
    /// The rectangle travels with the sender, so a handler can limit its work to those bounds.
    /// </summary>
    public delegate void OverlayImageAnimationEventHandler(OverlayImageAnimation sender, Rectangle bounds);
}
