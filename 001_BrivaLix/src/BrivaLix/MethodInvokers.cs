using System.Drawing;

namespace BrivaLix
{
    /// <summary>
    /// Declared in BrivaLix, so code inside that namespace resolves MethodInvoker to this type.
    /// </summary>
    public delegate void MethodInvoker();
    public delegate void UpdateBoundsInvoker(Rectangle bounds);
}
