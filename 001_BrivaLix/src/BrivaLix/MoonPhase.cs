/*
 * Moon phases numbered 1 to 8, with Unknown as zero and two out-of-range markers, 9 and 10.
 */
namespace BrivaLix
{
    public enum MoonPhase
    {
        Unknown = 0,
        New = 1,
        WaxingCrescent = 2,
        FirstQuarter = 3,
        WaxingGibbous = 4,
        Full = 5,
        WaningGibbous = 6,
        LastQuarter = 7,
        WaningCrescent = 8,
        OutOfRangeLow = 9,
        OutOfRangeHigh = 10,
    }
}
