using System;

namespace WELLATRO.Express.Pro.Functions
{
    /// <summary>
    /// A function with a fixed result type and a type rule for each argument; the last rule holds
    /// for the arguments after it, and no rule means any type is taken.
    /// </summary>
    public abstract class TypedFunction : FunctionBase
    {
        private Type m_tReturnType;
        private Predicate<Type>[] m_aRules;

        protected TypedFunction(string name, int minArgs, int maxArgs, Type returnType, params Predicate<Type>[] rules)
            : base(name, minArgs, maxArgs)
        {
            m_tReturnType = returnType;
            m_aRules = rules;
        }

        public override Type ReturnType
        {
            get { return m_tReturnType; }
        }

        public override int GetInvalidArgument(Type[] types)
        {
            if (m_aRules.Length == 0)
                return -1;
            for (int i = 0; i < types.Length; i++)
            {
                if (!m_aRules[Math.Min(i, m_aRules.Length - 1)](types[i]))
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// A rule that takes any type.
        /// </summary>
        protected static bool AnyType(Type type)
        {
            return true;
        }

        /// <summary>
        /// A rule that takes the given type or an unknown one.
        /// </summary>
        protected static Predicate<Type> OfType(Type expected)
        {
            return type => TypeRules.IsUnknown(type) || type == expected;
        }

        /// <summary>
        /// Gives the argument at index as a value of the enum T, or fallback when it is left out.
        /// </summary>
        protected static T EnumArgument<T>(object[] args, int index, T fallback) where T : struct, Enum
        {
            if (index >= args.Length)
                return fallback;
            return (T)Enum.ToObject(typeof(T), Convert.ToInt32(args[index]));
        }
    }
}
