using System;
using Microsoft.VisualBasic;

namespace WELLATRO.Express.Pro.Constants
{
    /// <summary>
    /// Null: no value.
    /// </summary>
    public class NullConstant : ConstantBase
    {
        public NullConstant() : base("Null", null)
        {
        }
    }

    /// <summary>
    /// NaN: not a number.
    /// </summary>
    public class NaNConstant : ConstantBase
    {
        public NaNConstant() : base("NaN", double.NaN)
        {
        }
    }

    /// <summary>
    /// Inf: positive infinity.
    /// </summary>
    public class InfConstant : ConstantBase
    {
        public InfConstant() : base("Inf", double.PositiveInfinity)
        {
        }
    }

    /// <summary>
    /// Pi: the ratio of a circle's circumference to its diameter.
    /// </summary>
    public class PiConstant : ConstantBase
    {
        public PiConstant() : base("Pi", Math.PI)
        {
        }
    }

    /// <summary>
    /// E: the base of natural logarithms.
    /// </summary>
    public class EConstant : ConstantBase
    {
        public EConstant() : base("E", Math.E)
        {
        }
    }

    /// <summary>
    /// True.
    /// </summary>
    public class TrueConstant : ConstantBase
    {
        public TrueConstant() : base("True", true)
        {
        }
    }

    /// <summary>
    /// False.
    /// </summary>
    public class FalseConstant : ConstantBase
    {
        public FalseConstant() : base("False", false)
        {
        }
    }

    /// <summary>
    /// YearInterval: a date interval for the date functions.
    /// </summary>
    public class YearConstant : ConstantBase
    {
        public YearConstant() : base("YearInterval", DateInterval.Year)
        {
        }
    }

    /// <summary>
    /// QuarterInterval: a date interval for the date functions.
    /// </summary>
    public class QuarterConstant : ConstantBase
    {
        public QuarterConstant() : base("QuarterInterval", DateInterval.Quarter)
        {
        }
    }

    /// <summary>
    /// MonthInterval: a date interval for the date functions.
    /// </summary>
    public class MonthConstant : ConstantBase
    {
        public MonthConstant() : base("MonthInterval", DateInterval.Month)
        {
        }
    }

    /// <summary>
    /// DayOfYearInterval: a date interval for the date functions.
    /// </summary>
    public class DayOfYearConstant : ConstantBase
    {
        public DayOfYearConstant() : base("DayOfYearInterval", DateInterval.DayOfYear)
        {
        }
    }

    /// <summary>
    /// DayInterval: a date interval for the date functions.
    /// </summary>
    public class DayConstant : ConstantBase
    {
        public DayConstant() : base("DayInterval", DateInterval.Day)
        {
        }
    }

    /// <summary>
    /// WeekOfYearInterval: a date interval for the date functions.
    /// </summary>
    public class WeekOfYearConstant : ConstantBase
    {
        public WeekOfYearConstant() : base("WeekOfYearInterval", DateInterval.WeekOfYear)
        {
        }
    }

    /// <summary>
    /// WeekdayInterval: a date interval for the date functions.
    /// </summary>
    public class WeekdayConstant : ConstantBase
    {
        public WeekdayConstant() : base("WeekdayInterval", DateInterval.Weekday)
        {
        }
    }

    /// <summary>
    /// HourInterval: a date interval for the date functions.
    /// </summary>
    public class HourConstant : ConstantBase
    {
        public HourConstant() : base("HourInterval", DateInterval.Hour)
        {
        }
    }

    /// <summary>
    /// MinuteInterval: a date interval for the date functions.
    /// </summary>
    public class MinuteConstant : ConstantBase
    {
        public MinuteConstant() : base("MinuteInterval", DateInterval.Minute)
        {
        }
    }

    /// <summary>
    /// SecondInterval: a date interval for the date functions.
    /// </summary>
    public class SecondConstant : ConstantBase
    {
        public SecondConstant() : base("SecondInterval", DateInterval.Second)
        {
        }
    }

    /// <summary>
    /// System: the first day of the week as the system sets it.
    /// </summary>
    public class SystemConstant : ConstantBase
    {
        public SystemConstant() : base("System", FirstDayOfWeek.System)
        {
        }
    }

    /// <summary>
    /// Sunday as the first day of the week.
    /// </summary>
    public class SundayConstant : ConstantBase
    {
        public SundayConstant() : base("Sunday", FirstDayOfWeek.Sunday)
        {
        }
    }

    /// <summary>
    /// Monday as the first day of the week.
    /// </summary>
    public class MondayConstant : ConstantBase
    {
        public MondayConstant() : base("Monday", FirstDayOfWeek.Monday)
        {
        }
    }

    /// <summary>
    /// Tuesday as the first day of the week.
    /// </summary>
    public class TuesdayConstant : ConstantBase
    {
        public TuesdayConstant() : base("Tuesday", FirstDayOfWeek.Tuesday)
        {
        }
    }

    /// <summary>
    /// Wednesday as the first day of the week.
    /// </summary>
    public class WednesdayConstant : ConstantBase
    {
        public WednesdayConstant() : base("Wednesday", FirstDayOfWeek.Wednesday)
        {
        }
    }

    /// <summary>
    /// Thursday as the first day of the week.
    /// </summary>
    public class ThursdayConstant : ConstantBase
    {
        public ThursdayConstant() : base("Thursday", FirstDayOfWeek.Thursday)
        {
        }
    }

    /// <summary>
    /// Friday as the first day of the week.
    /// </summary>
    public class FridayConstant : ConstantBase
    {
        public FridayConstant() : base("Friday", FirstDayOfWeek.Friday)
        {
        }
    }

    /// <summary>
    /// Saturday as the first day of the week.
    /// </summary>
    public class SaturdayConstant : ConstantBase
    {
        public SaturdayConstant() : base("Saturday", FirstDayOfWeek.Saturday)
        {
        }
    }

    /// <summary>
    /// Jan1: the week of January 1 is the first week of the year.
    /// </summary>
    public class Jan1Constant : ConstantBase
    {
        public Jan1Constant() : base("Jan1", FirstWeekOfYear.Jan1)
        {
        }
    }

    /// <summary>
    /// FirstFourDays: the first week with at least four days is the first week of the year.
    /// </summary>
    public class FirstFourDaysConstant : ConstantBase
    {
        public FirstFourDaysConstant() : base("FirstFourDays", FirstWeekOfYear.FirstFourDays)
        {
        }
    }

    /// <summary>
    /// FirstFullWeek: the first full week is the first week of the year.
    /// </summary>
    public class FirstFullWeekConstant : ConstantBase
    {
        public FirstFullWeekConstant() : base("FirstFullWeek", FirstWeekOfYear.FirstFullWeek)
        {
        }
    }

    /// <summary>
    /// BankersRounding: midpoints round to the even number.
    /// </summary>
    public class BankersRoundingConstant : ConstantBase
    {
        public BankersRoundingConstant() : base("BankersRounding", MidpointRounding.ToEven)
        {
        }
    }

    /// <summary>
    /// MathRounding: midpoints round away from zero.
    /// </summary>
    public class MathRoundingConstant : ConstantBase
    {
        public MathRoundingConstant() : base("MathRounding", MidpointRounding.AwayFromZero)
        {
        }
    }
}
