using System.Drawing;

namespace BrivaLix
{
    /// <summary>
    /// The off-screen buffer of one screen and the graphics that draw into it. Controls render here,
    /// and the screen copies the buffer to the window.
    /// </summary>
    public class ScreenRenderInfo
    {
        public Bitmap ScrBuffer;
        public Graphics ScrGraphics;

        public ScreenRenderInfo(Bitmap buffer)
        {
            ScrBuffer = buffer;
            ScrGraphics = Graphics.FromImage(buffer);
        }
    }
}
