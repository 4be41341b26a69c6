// Stand-in for the DateTimeExtensions library (not served by a registry): only the members that
// Personas calls (DateTime.IsHoliday with a WorkingDayCultureInfo). The holidays are worked out
// from the calendar: Colombia's (es-CO) fixed feasts, the ones that Law 51 of 1983 moves to the
// next Monday, and the ones that hang on Easter.
using System;
using System.Collections.Generic;
using DateTimeExtensions.WorkingDays;

namespace DateTimeExtensions
{
    public static class DateTimeExtensions
    {
        public static bool IsHoliday(this DateTime day, WorkingDayCultureInfo workingDayCultureInfo)
        {
            return workingDayCultureInfo.IsHoliday(day);
        }
    }
}

namespace DateTimeExtensions.WorkingDays
{
    public class WorkingDayCultureInfo
    {
        private readonly List<DateTime> extraHolidays = new List<DateTime>();

        // extraHolidays: further days off of the caller's own (may be null).
        public WorkingDayCultureInfo(string name, IEnumerable<DateTime> extraHolidays)
        {
            if (!string.Equals(name, "es-CO", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("No holidays known for culture " + name);
            if (extraHolidays != null)
                foreach (DateTime d in extraHolidays) this.extraHolidays.Add(d.Date);
        }

        public bool IsHoliday(DateTime day)
        {
            return extraHolidays.Contains(day.Date) || HolidaysOf(day.Year).Contains(day.Date);
        }

        private static List<DateTime> HolidaysOf(int year)
        {
            var days = new List<DateTime>
            {
                new DateTime(year, 1, 1), new DateTime(year, 5, 1), new DateTime(year, 7, 20),
                new DateTime(year, 8, 7), new DateTime(year, 12, 8), new DateTime(year, 12, 25)
            };
            foreach (var md in new[] { (1, 6), (3, 19), (6, 29), (8, 15), (10, 12), (11, 1), (11, 11) })
                days.Add(NextMonday(new DateTime(year, md.Item1, md.Item2)));
            DateTime easter = Easter(year);
            days.Add(easter.AddDays(-3));
            days.Add(easter.AddDays(-2));
            days.Add(NextMonday(easter.AddDays(39)));
            days.Add(NextMonday(easter.AddDays(60)));
            days.Add(NextMonday(easter.AddDays(68)));
            return days;
        }

        private static DateTime NextMonday(DateTime d)
        {
            return d.AddDays(((int)DayOfWeek.Monday - (int)d.DayOfWeek + 7) % 7);
        }

        // Gregorian Easter Sunday (anonymous Gregorian algorithm).
        private static DateTime Easter(int y)
        {
            int a = y % 19, b = y / 100, c = y % 100, d = b / 4, e = b % 4, f = (b + 8) / 25;
            int g = (b - f + 1) / 3, h = (19 * a + b - d - g + 15) % 30, i = c / 4, k = c % 4;
            int l = (32 + 2 * e + 2 * i - h - k) % 7, m = (a + 11 * h + 22 * l) / 451;
            int month = (h + l - 7 * m + 114) / 31, day = (h + l - 7 * m + 114) % 31 + 1;
            return new DateTime(y, month, day);
        }
    }
}
