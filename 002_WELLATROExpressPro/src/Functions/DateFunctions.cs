using System;
using Microsoft.VisualBasic;

namespace WELLATRO.Express.Pro.Functions
{
    // The interval, first day of week and first week of year arguments are the DateInterval,
    // FirstDayOfWeek and FirstWeekOfYear values of the parser's constants.

    /// <summary>
    /// A function of no arguments giving the current time.
    /// </summary>
    public abstract class ClockFunction : TypedFunction
    {
        private Func<DateTime> m_fClock;

        protected ClockFunction(string name, Func<DateTime> clock)
            : base(name, 0, 0, typeof(DateTime))
        {
            m_fClock = clock;
        }

        public override object Evaluate(object[] args)
        {
            return m_fClock();
        }
    }

    public class NowFunction : ClockFunction
    {
        public NowFunction() : base("Now", () => DateTime.Now) { }
    }

    public class TodayFunction : ClockFunction
    {
        public TodayFunction() : base("Today", () => DateTime.Today) { }
    }

    /// <summary>
    /// A function giving one part of a date, as a number.
    /// </summary>
    public abstract class DateFieldFunction : TypedFunction
    {
        private Func<DateTime, int> m_fField;

        protected DateFieldFunction(string name, Func<DateTime, int> field)
            : base(name, 1, 1, typeof(int), TypeRules.IsDate)
        {
            m_fField = field;
        }

        public override object Evaluate(object[] args)
        {
            return m_fField(Convert.ToDateTime(args[0]));
        }
    }

    public class YearFunction : DateFieldFunction
    {
        public YearFunction() : base("Year", DateAndTime.Year) { }
    }

    public class MonthFunction : DateFieldFunction
    {
        public MonthFunction() : base("Month", DateAndTime.Month) { }
    }

    public class DayFunction : DateFieldFunction
    {
        public DayFunction() : base("Day", DateAndTime.Day) { }
    }

    public class HourFunction : DateFieldFunction
    {
        public HourFunction() : base("Hour", DateAndTime.Hour) { }
    }

    public class MinuteFunction : DateFieldFunction
    {
        public MinuteFunction() : base("Minute", DateAndTime.Minute) { }
    }

    public class SecondFunction : DateFieldFunction
    {
        public SecondFunction() : base("Second", DateAndTime.Second) { }
    }

    /// <summary>
    /// Date(year, month, day).
    /// </summary>
    public class DateFunction : TypedFunction
    {
        public DateFunction() : base("Date", 3, 3, typeof(DateTime), TypeRules.IsNumber) { }

        public override object Evaluate(object[] args)
        {
            return DateAndTime.DateSerial(Convert.ToInt32(args[0]), Convert.ToInt32(args[1]), Convert.ToInt32(args[2]));
        }
    }

    /// <summary>
    /// WeekDay(d[, first day of week]): the day's number in its week, from 1; the week starts on
    /// Sunday by default.
    /// </summary>
    public class WeekDayFunction : TypedFunction
    {
        public WeekDayFunction()
            : base("WeekDay", 1, 2, typeof(int), TypeRules.IsDate, OfType(typeof(FirstDayOfWeek)))
        {
        }

        public override object Evaluate(object[] args)
        {
            return DateAndTime.Weekday(Convert.ToDateTime(args[0]), EnumArgument(args, 1, FirstDayOfWeek.Sunday));
        }
    }

    /// <summary>
    /// DateAdd(interval, n, d): d moved by n intervals.
    /// </summary>
    public class DateAddFunction : TypedFunction
    {
        public DateAddFunction()
            : base("DateAdd", 3, 3, typeof(DateTime), OfType(typeof(DateInterval)), TypeRules.IsNumber, TypeRules.IsDate)
        {
        }

        public override object Evaluate(object[] args)
        {
            return DateAndTime.DateAdd(EnumArgument(args, 0, DateInterval.Day), Convert.ToDouble(args[1]), Convert.ToDateTime(args[2]));
        }
    }

    /// <summary>
    /// DateDiff(interval, d1, d2[, first day of week[, first week of year]]): the number of
    /// intervals from d1 to d2.
    /// </summary>
    public class DateDiffFunction : TypedFunction
    {
        public DateDiffFunction()
            : base("DateDiff", 3, 5, typeof(long), OfType(typeof(DateInterval)), TypeRules.IsDate, TypeRules.IsDate,
                OfType(typeof(FirstDayOfWeek)), OfType(typeof(FirstWeekOfYear)))
        {
        }

        public override object Evaluate(object[] args)
        {
            return DateAndTime.DateDiff(EnumArgument(args, 0, DateInterval.Day), Convert.ToDateTime(args[1]), Convert.ToDateTime(args[2]),
                EnumArgument(args, 3, FirstDayOfWeek.Sunday), EnumArgument(args, 4, FirstWeekOfYear.Jan1));
        }
    }

    /// <summary>
    /// DatePart(interval, d[, first day of week[, first week of year]]): the given part of d.
    /// </summary>
    public class DatePartFunction : TypedFunction
    {
        public DatePartFunction()
            : base("DatePart", 2, 4, typeof(int), OfType(typeof(DateInterval)), TypeRules.IsDate,
                OfType(typeof(FirstDayOfWeek)), OfType(typeof(FirstWeekOfYear)))
        {
        }

        public override object Evaluate(object[] args)
        {
            return DateAndTime.DatePart(EnumArgument(args, 0, DateInterval.Day), Convert.ToDateTime(args[1]),
                EnumArgument(args, 2, FirstDayOfWeek.Sunday), EnumArgument(args, 3, FirstWeekOfYear.Jan1));
        }
    }
}
