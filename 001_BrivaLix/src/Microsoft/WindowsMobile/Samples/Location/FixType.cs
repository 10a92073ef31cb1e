namespace Microsoft.WindowsMobile.Samples.Location
{
    /// <summary>
    /// The type of the GPS fix
    /// </summary>
    internal enum FixType : int
    {
        /// <summary>
        /// No active flag or flag has non-zero status
        /// </summary>
        Unknown,
        /// <summary>
        /// The receiver has a 2d fix but CANNOT provide altitude
        /// </summary>
        XyD,
        /// <summary>
        /// The receiver has a 3d fix and can provide altitude
        /// </summary>
        XyzD
    }
}
