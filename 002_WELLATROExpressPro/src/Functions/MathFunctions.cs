using System;

namespace WELLATRO.Express.Pro.Functions
{
    /// <summary>
    /// A function of one number, computed in double; when a decimal form is given, a decimal
    /// argument is computed in decimal.
    /// </summary>
    public abstract class OneNumberFunction : TypedFunction
    {
        private Func<double, double> m_fDouble;
        private Func<decimal, decimal> m_fDecimal;

        protected OneNumberFunction(string name, Func<double, double> onDouble, Func<decimal, decimal> onDecimal = null)
            : base(name, 1, 1, typeof(double), TypeRules.IsNumber)
        {
            m_fDouble = onDouble;
            m_fDecimal = onDecimal;
        }

        public override object Evaluate(object[] args)
        {
            if (args[0] is decimal && m_fDecimal != null)
                return m_fDecimal((decimal)args[0]);
            return m_fDouble(Convert.ToDouble(args[0]));
        }
    }

    /// <summary>
    /// A function of two numbers, computed in double.
    /// </summary>
    public abstract class TwoNumberFunction : TypedFunction
    {
        private Func<double, double, double> m_fFunction;

        protected TwoNumberFunction(string name, Func<double, double, double> function)
            : base(name, 2, 2, typeof(double), TypeRules.IsNumber)
        {
            m_fFunction = function;
        }

        public override object Evaluate(object[] args)
        {
            return m_fFunction(Convert.ToDouble(args[0]), Convert.ToDouble(args[1]));
        }
    }

    public class AbsFunction : OneNumberFunction
    {
        public AbsFunction() : base("Abs", Math.Abs, Math.Abs) { }
    }

    public class CeilingFunction : OneNumberFunction
    {
        public CeilingFunction() : base("Ceiling", Math.Ceiling, Math.Ceiling) { }
    }

    public class FloorFunction : OneNumberFunction
    {
        public FloorFunction() : base("Floor", Math.Floor, Math.Floor) { }
    }

    /// <summary>
    /// The integer part: the number with its fraction dropped.
    /// </summary>
    public class IntFunction : OneNumberFunction
    {
        public IntFunction() : base("Int", Math.Truncate, Math.Truncate) { }
    }

    public class NegFunction : OneNumberFunction
    {
        public NegFunction() : base("Neg", x => -x, x => -x) { }
    }

    public class SqrtFunction : OneNumberFunction
    {
        public SqrtFunction() : base("Sqrt", Math.Sqrt) { }
    }

    public class ExpFunction : OneNumberFunction
    {
        public ExpFunction() : base("Exp", Math.Exp) { }
    }

    /// <summary>
    /// The natural logarithm.
    /// </summary>
    public class LnFunction : OneNumberFunction
    {
        public LnFunction() : base("Ln", Math.Log) { }
    }

    public class Log10Function : OneNumberFunction
    {
        public Log10Function() : base("Log10", Math.Log10) { }
    }

    /// <summary>
    /// Log(x, base): the logarithm of x in the given base.
    /// </summary>
    public class LogFunction : TwoNumberFunction
    {
        public LogFunction() : base("Log", Math.Log) { }
    }

    public class PowerFunction : TwoNumberFunction
    {
        public PowerFunction() : base("Power", Math.Pow) { }
    }

    /// <summary>
    /// Root(x, n): the n-th root of x; an odd root of a negative number is negative.
    /// </summary>
    public class RootFunction : TwoNumberFunction
    {
        public RootFunction() : base("Root", (x, n) => x < 0 && n % 2 == 1 ? -Math.Pow(-x, 1 / n) : Math.Pow(x, 1 / n)) { }
    }

    /// <summary>
    /// Round(x[, digits[, rounding]]): the rounding is a MidpointRounding value, to even by default.
    /// </summary>
    public class RoundFunction : TypedFunction
    {
        public RoundFunction()
            : base("Round", 1, 3, typeof(double), TypeRules.IsNumber, TypeRules.IsNumber, OfType(typeof(MidpointRounding)))
        {
        }

        public override object Evaluate(object[] args)
        {
            int digits = args.Length > 1 ? Convert.ToInt32(args[1]) : 0;
            MidpointRounding mode = EnumArgument(args, 2, MidpointRounding.ToEven);
            if (args[0] is decimal)
                return Math.Round((decimal)args[0], digits, mode);
            return Math.Round(Convert.ToDouble(args[0]), digits, mode);
        }
    }

    /// <summary>
    /// A random number from 0 up to, but not including, 1.
    /// </summary>
    public class RandomFunction : TypedFunction
    {
        private Random m_oRandom = new Random();

        public RandomFunction() : base("Random", 0, 0, typeof(double)) { }

        public override object Evaluate(object[] args)
        {
            lock (m_oRandom)
                return m_oRandom.NextDouble();
        }
    }
}
