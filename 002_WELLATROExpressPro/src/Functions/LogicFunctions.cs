using System;

namespace WELLATRO.Express.Pro.Functions
{
    /// <summary>
    /// A function that asks for an argument's value only when the result depends on it, so with
    /// short circuit the other arguments are never computed.
    /// </summary>
    public abstract class DecidingFunction : TypedFunction
    {
        protected DecidingFunction(string name, int minArgs, int maxArgs, Type returnType, params Predicate<Type>[] rules)
            : base(name, minArgs, maxArgs, returnType, rules)
        {
        }

        /// <summary>
        /// Gives the result from count arguments; argument(i) gives the value of the i-th one.
        /// </summary>
        protected abstract object Decide(int count, Func<int, object> argument);

        public override object Evaluate(object[] args)
        {
            return Decide(args.Length, i => args[i]);
        }

        public override object EvaluateShortCircuit(Func<object>[] args)
        {
            return Decide(args.Length, i => args[i]());
        }
    }

    /// <summary>
    /// (condition, a[, b]): a when the condition is true, else b, or null when b is left out.
    /// </summary>
    public abstract class ConditionFunction : DecidingFunction
    {
        protected ConditionFunction(string name, int minArgs)
            : base(name, minArgs, 3, null, TypeRules.IsBoolean, AnyType)
        {
        }

        protected override object Decide(int count, Func<int, object> argument)
        {
            if (Convert.ToBoolean(argument(0)))
                return argument(1);
            return count > 2 ? argument(2) : null;
        }
    }

    public class IIFFunction : ConditionFunction
    {
        public IIFFunction() : base("IIF", 3) { }
    }

    public class IFFunction : ConditionFunction
    {
        public IFFunction() : base("IF", 2) { }
    }

    /// <summary>
    /// Two or more conditions read in order; the first one equal to the deciding value gives the
    /// result, else the result is the opposite value.
    /// </summary>
    public abstract class JunctionFunction : DecidingFunction
    {
        private bool m_bDeciding;

        protected JunctionFunction(string name, bool deciding)
            : base(name, 2, int.MaxValue, typeof(bool), TypeRules.IsBoolean)
        {
            m_bDeciding = deciding;
        }

        protected override object Decide(int count, Func<int, object> argument)
        {
            for (int i = 0; i < count; i++)
            {
                if (Convert.ToBoolean(argument(i)) == m_bDeciding)
                    return m_bDeciding;
            }
            return !m_bDeciding;
        }
    }

    public class AndFunction : JunctionFunction
    {
        public AndFunction() : base("And", false) { }
    }

    public class OrFunction : JunctionFunction
    {
        public OrFunction() : base("Or", true) { }
    }

    /// <summary>
    /// In(x, a, ...): true when x equals one of the rest.
    /// </summary>
    public class InFunction : TypedFunction
    {
        public InFunction() : base("In", 2, int.MaxValue, typeof(bool)) { }

        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.FirstNot(types, type => TypeRules.SameKind(types[0], type));
        }

        public override object Evaluate(object[] args)
        {
            for (int i = 1; i < args.Length; i++)
            {
                if (TypeRules.AreEqual(args[0], args[i]))
                    return true;
            }
            return false;
        }
    }

    /// <summary>
    /// A function telling whether its one argument, of any type, passes a test.
    /// </summary>
    public abstract class ValueTestFunction : TypedFunction
    {
        private Predicate<object> m_fTest;

        protected ValueTestFunction(string name, Predicate<object> test)
            : base(name, 1, 1, typeof(bool))
        {
            m_fTest = test;
        }

        public override object Evaluate(object[] args)
        {
            return m_fTest(args[0]);
        }
    }

    /// <summary>
    /// True for null or DBNull.
    /// </summary>
    public class IsNullFunction : ValueTestFunction
    {
        public IsNullFunction() : base("IsNull", value => value == null || value is DBNull) { }
    }

    public class IsDBNullFunction : ValueTestFunction
    {
        public IsDBNullFunction() : base("IsDBNull", value => value is DBNull) { }
    }
}
