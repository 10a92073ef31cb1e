/*
 * Holds an image together with a resource path and a size. When no image is passed in, it loads
 * the image from a manifest resource of the executing assembly, and Render draws it at a given
 * point. Render logs any drawing exception and returns false. If loading fails, Image stays null,
 * and Render then draws nothing but still returns true.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.IO;

namespace BrivaLix
{
    public class ImageClass
    {
        public string FullName;
        public string Name;
        public Size Size;
        public Image Image;

        public ImageClass()
	    {
	    }

        /// <summary>
        /// Size is stored as given and is not used for scaling: Render always draws at the image's
        /// own width and height.
        /// </summary>
        public ImageClass(string fullName, Image img, Size sz)
        {
            this.FullName = fullName;            
            this.Size = sz;
            this.Image = img;

            if (img == null)
                LoadFromResource();
        }

        public void Dispose()
        {
        }

        public bool Render(Graphics g, int x, int y)
        {
            try
            {
                if (Image != null)
                    g.DrawImage(Image, new Rectangle(x, y, Image.Width, Image.Height));
                return true;
            }
            catch (Exception ex)
            {
                SystemLog.Error("Image.Render()");
                SystemLog.Exception(ex);
                return false;
            }
        }

        private void LoadFromResource()
        {
            try
            {
                Stream str = Assembly.GetExecutingAssembly().GetManifestResourceStream(FullName);
                // A Bitmap needs its stream for its whole life, so a copy that owns its pixels is
                // kept and the stream can be closed.
                using (Bitmap loaded = new Bitmap(str))
                    Image = new Bitmap(loaded);
                str.Close();
            }
            catch
            {
                // Any failure while loading is swallowed here, so the image is unset rather than
                // the constructor throwing.
                return;
            }
        }
    }
}
