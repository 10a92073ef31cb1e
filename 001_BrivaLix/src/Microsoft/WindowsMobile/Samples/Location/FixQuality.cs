namespace Microsoft.WindowsMobile.Samples.Location
{
    /// <summary>
    /// The quality of the GPS signal
    /// </summary>
    internal enum FixQuality : int
    {
        /// <summary>
        /// No active flag or flag has non-zero status
        /// </summary>
        Unknown,
        /// <summary>
        /// GPS Fix
        /// </summary>
        Gps,
        /// <summary>
        /// Differential GPS fix
        /// </summary>
        DGps,
    }
}
