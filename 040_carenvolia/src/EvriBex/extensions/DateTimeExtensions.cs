using System;

namespace ca.renvolia.EvriBex.extensions
{
    public static class DateTimeExtensions
    {
        #region public static methods
        /// <summary>
        /// Counts whole calendar months from start's month to end's month, ignoring days. For
        /// example Jan 31 to Feb 1 gives 1, and Mar 5 to Mar 28 gives 0. Missing dates, or start
        /// after end, give 0.
        /// </summary>
        public static Int32 SpanningMonths(this DateTime? start, DateTime? end)
        {
            if (!start.HasValue || !end.HasValue || start > end)
            {
                return 0;
            }

            Int32 months = 0;
            // we deal with only 'dates', discount the times
            DateTime currentDate = new DateTime(start.Value.Year, start.Value.Month, 1);
            DateTime endDate = new DateTime(end.Value.Year, end.Value.Month, 1);

            while (currentDate < endDate)
            {
                currentDate = currentDate.AddMonths(1);
                months++;
            }

            return months;
        }

        /// <summary>
        /// returns the first day of the next month
        /// </summary>
        /// <param name="date"></param>
        /// <returns></returns>
        public static DateTime FirstOfNextMonth(this DateTime date)
        {
            // Adding a month first and then resetting to day 1 avoids a day overflow. Jan 31
            // becomes Feb 28 or 29, and then Feb 1.
            var result = date.AddMonths(1);
            return new DateTime(result.Year, result.Month, 1);
        }

        /// <summary>
        /// returns the first day of the month based on the given date
        /// </summary>
        /// <param name="date"></param>
        /// <returns></returns>
        public static DateTime FirstOfTheMonth(this DateTime date)
        {
            // The time of day is kept only when the date already falls on day 1; otherwise the
            // result is midnight.
            return (date.Day == 1) ? date : new DateTime(date.Year, date.Month, 1);
        }

        /// <summary>
        /// returns the last day of the month of the given date
        /// </summary>
        /// <param name="date"></param>
        /// <returns></returns>
        public static DateTime LastOfTheMonth(this DateTime date)
        {
            var result = new DateTime(date.Year, date.Month, 1);
            result = result.AddMonths(1);
            // Gives the last second of the month, for example Feb 29 23:59:59 in 2024, not
            // midnight. Ticks after that second are excluded.
            return result.AddSeconds(-1);
        }
        #endregion
    }
}
