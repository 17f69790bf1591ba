/*
 * Numeric list functions: each ListFunction subclass hands the base one double aggregate and one
 * decimal aggregate from Enumerable, and Evaluate converts every argument to one of the two types
 * per call and runs the matching aggregate. Count stands apart and only counts its arguments.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELLATRO.Express.Pro.Functions
{
    /// <summary>
    /// A function of one or more numbers, computed in decimal when any of them is decimal and in
    /// double otherwise.
    /// </summary>
    public abstract class ListFunction : TypedFunction
    {
        private Func<IEnumerable<double>, double> m_fDouble;
        private Func<IEnumerable<decimal>, decimal> m_fDecimal;

        /// <summary>
        /// Takes one to int.MaxValue arguments, all checked by the single IsNumber rule, which
        /// TypedFunction applies to every position.
        /// </summary>
        protected ListFunction(string name, Func<IEnumerable<double>, double> onDouble, Func<IEnumerable<decimal>, decimal> onDecimal)
            : base(name, 1, int.MaxValue, typeof(double), TypeRules.IsNumber)
        {
            m_fDouble = onDouble;
            m_fDecimal = onDecimal;
        }

        public override object Evaluate(object[] args)
        {
            // Example: Sum(1, 2.5) with no decimal argument takes the double path and gives 3.5.
            if (TypeRules.HasDecimal(args))
                return m_fDecimal(args.Select(value => Convert.ToDecimal(value)));
            return m_fDouble(args.Select(value => Convert.ToDouble(value)));
        }
    }

    public class SumFunction : ListFunction
    {
        public SumFunction() : base("Sum", Enumerable.Sum, Enumerable.Sum) { }
    }

    public class MinFunction : ListFunction
    {
        public MinFunction() : base("Min", Enumerable.Min, Enumerable.Min) { }
    }

    public class MaxFunction : ListFunction
    {
        public MaxFunction() : base("Max", Enumerable.Max, Enumerable.Max) { }
    }

    public class AverageFunction : ListFunction
    {
        public AverageFunction() : base("Average", Enumerable.Average, Enumerable.Average) { }
    }

    /// <summary>
    /// The number of arguments, of any types.
    /// </summary>
    public class CountFunction : TypedFunction
    {
        /// <summary>
        /// No rules are passed, so TypedFunction.GetInvalidArgument accepts every type; the count
        /// comes back as a double.
        /// </summary>
        public CountFunction() : base("Count", 1, int.MaxValue, typeof(double)) { }

        public override object Evaluate(object[] args)
        {
            return (double)args.Length;
        }
    }
}
