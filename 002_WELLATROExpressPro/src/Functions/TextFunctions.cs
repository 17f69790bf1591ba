using System;
using System.Globalization;
using Microsoft.VisualBasic;
using WELLATRO.Express.Pro.Exceptions;

namespace WELLATRO.Express.Pro.Functions
{
    /// <summary>
    /// A function of one text.
    /// </summary>
    public abstract class OneTextFunction : TypedFunction
    {
        private Func<string, object> m_fFunction;

        protected OneTextFunction(string name, Type returnType, Func<string, object> function)
            : base(name, 1, 1, returnType, TypeRules.IsString)
        {
            m_fFunction = function;
        }

        public override object Evaluate(object[] args)
        {
            return m_fFunction(Convert.ToString(args[0]));
        }
    }

    public class LenFunction : OneTextFunction
    {
        public LenFunction() : base("Len", typeof(int), text => text.Length) { }
    }

    public class LowerFunction : OneTextFunction
    {
        public LowerFunction() : base("Lower", typeof(string), text => text.ToLower()) { }
    }

    public class UpperFunction : OneTextFunction
    {
        public UpperFunction() : base("Upper", typeof(string), text => text.ToUpper()) { }
    }

    public class TrimFunction : OneTextFunction
    {
        public TrimFunction() : base("Trim", typeof(string), text => text.Trim()) { }
    }

    /// <summary>
    /// ToNumber(s): the number the text holds, read in the invariant culture.
    /// </summary>
    public class ToNumberFunction : OneTextFunction
    {
        public ToNumberFunction() : base("ToNumber", typeof(double), Parse) { }

        private static object Parse(string text)
        {
            double value;
            if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out value))
                throw new EvaluateException("ToNumber: \"" + text + "\" is not a number.");
            return value;
        }
    }

    /// <summary>
    /// Format(value, format): the value written by its .NET format string in the current culture.
    /// </summary>
    public class FormatFunction : TypedFunction
    {
        public FormatFunction() : base("Format", 2, 2, typeof(string), AnyType, TypeRules.IsString) { }

        public override object Evaluate(object[] args)
        {
            IFormattable value = args[0] as IFormattable;
            if (value == null)
                return Convert.ToString(args[0], CultureInfo.CurrentCulture);
            return value.ToString(Convert.ToString(args[1]), CultureInfo.CurrentCulture);
        }
    }

    /// <summary>
    /// Left(s, n): the first n characters.
    /// </summary>
    public class LeftFunction : TypedFunction
    {
        public LeftFunction() : base("Left", 2, 2, typeof(string), TypeRules.IsString, TypeRules.IsNumber) { }

        public override object Evaluate(object[] args)
        {
            return Strings.Left(Convert.ToString(args[0]), Convert.ToInt32(args[1]));
        }
    }

    /// <summary>
    /// Mid(s, start[, length]): the characters from the one-based start, to the end by default.
    /// </summary>
    public class MidFunction : TypedFunction
    {
        public MidFunction() : base("Mid", 2, 3, typeof(string), TypeRules.IsString, TypeRules.IsNumber) { }

        public override object Evaluate(object[] args)
        {
            string text = Convert.ToString(args[0]);
            int start = Convert.ToInt32(args[1]);
            return args.Length > 2 ? Strings.Mid(text, start, Convert.ToInt32(args[2])) : Strings.Mid(text, start);
        }
    }

    /// <summary>
    /// Substitute(s, old, new): s with every occurrence of old replaced by new.
    /// </summary>
    public class SubstituteFunction : TypedFunction
    {
        public SubstituteFunction() : base("Substitute", 3, 3, typeof(string), TypeRules.IsString) { }

        public override object Evaluate(object[] args)
        {
            return Convert.ToString(args[0]).Replace(Convert.ToString(args[1]), Convert.ToString(args[2]));
        }
    }

    /// <summary>
    /// Find(what, s[, start]): the one-based position of what in s from start, or 0 when absent.
    /// </summary>
    public class FindFunction : TypedFunction
    {
        public FindFunction() : base("Find", 2, 3, typeof(int), TypeRules.IsString, TypeRules.IsString, TypeRules.IsNumber) { }

        public override object Evaluate(object[] args)
        {
            int start = args.Length > 2 ? Convert.ToInt32(args[2]) : 1;
            return Strings.InStr(start, Convert.ToString(args[1]), Convert.ToString(args[0]), CompareMethod.Binary);
        }
    }
}
