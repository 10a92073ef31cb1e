namespace BrivaLix
{
    /// <summary>
    /// Represents the resolution of the device screen
    /// </summary>
    public enum ScreenResolution
    {
        /// <summary>
        /// Identifiers cannot start with a digit, hence the n prefix on each size.
        /// </summary>
        nUnknown = 0,
        n240x320 = 1,
        n480x640 = 2,
        n480x800 = 3
    }
}
