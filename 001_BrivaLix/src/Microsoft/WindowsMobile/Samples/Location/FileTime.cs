namespace Microsoft.WindowsMobile.Samples.Location
{
    /// <summary>
    /// An interop compatible representation of a .NET filetime.
    /// </summary>
    internal struct FileTime
    {
        /// <summary>
        /// Two 32-bit halves, low first, as in the native FILETIME layout; keep the field order.
        /// </summary>
        int dwLowDateTime;
        int dwHighDateTime;
    }
}
