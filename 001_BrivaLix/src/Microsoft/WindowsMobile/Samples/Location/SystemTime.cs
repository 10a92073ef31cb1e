namespace Microsoft.WindowsMobile.Samples.Location
{
    /// <summary>
    /// The SYSTEMTIME structure represents a date and time using individual members for 
    /// the month, day, year, weekday, hour, minute, second, and millisecond.
    /// </summary>
    internal struct SystemTime
    {
        /// <summary>
        /// Eight shorts in the native SYSTEMTIME order, with dayOfWeek between month and day;
        /// reordering breaks the layout.
        /// </summary>
        internal short year;
        internal short month;
        internal short dayOfWeek;
        internal short day;
        internal short hour;
        internal short minute;
        internal short second;
        internal short millisecond;
    }
}
