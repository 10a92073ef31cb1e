namespace Microsoft.WindowsMobile.Samples.Location
{
    /// <summary>
    /// The selection state of the GPS unit
    /// </summary>
    internal enum FixSelection : int
    {
        /// <summary>
        /// No active flag or flag has non-zero status
        /// </summary>
        Unknown,
        /// <summary>
        /// Device is uses auto selection to determine fix
        /// </summary>
        Auto,
        /// <summary>
        /// Fix selection is manual
        /// </summary>
        Manual
    }
}
