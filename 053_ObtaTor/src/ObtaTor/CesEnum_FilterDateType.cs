/*
 * Named date-range choices for a filter, each with a fixed integer.
 */
namespace ObtaTor
{
    public enum CesEnum_FilterDateType
    {
        /// <summary>
        /// Zero, so an unset value reads as user-defined.
        /// </summary>
        CesUserDefined= 0,
        CesToday= 1,
        CesYesterday= 2,
        CesWeek= 3,
        CesMonth= 4,
        CesQuarter= 5,
        CesYear= 6,
        CesTomorrow= 7,
    }
}
