using System;

namespace WELLATRO.Express.Pro
{
    /// <summary>
    /// What functions and operators share: the types they take and give for Validate, and their
    /// evaluation.
    /// </summary>
    public abstract class OperationBase
    {
        private string m_sName;
        private bool m_bIsShortCircuitSupported = false;

        protected OperationBase(string name)
        {
            m_sName = name;
        }

        /// <summary>
        /// The name the expression calls it by.
        /// </summary>
        public string Name
        {
            get { return m_sName; }
        }

        /// <summary>
        /// When set, the arguments come to EvaluateShortCircuit and are computed only when asked.
        /// </summary>
        public bool IsShortCircuitSupported
        {
            get { return m_bIsShortCircuitSupported; }
            set { m_bIsShortCircuitSupported = value; }
        }

        /// <summary>
        /// The type of the result, or null where it varies.
        /// </summary>
        public virtual Type ReturnType
        {
            get { return null; }
        }

        /// <summary>
        /// Gives the zero-based index of the first argument whose type can't be taken, or -1.
        /// A null type is unknown and passes.
        /// </summary>
        public virtual int GetInvalidArgument(Type[] types)
        {
            return -1;
        }

        /// <summary>
        /// Computes the result from the argument values.
        /// </summary>
        public abstract object Evaluate(object[] args);

        /// <summary>
        /// Computes the result from arguments that are evaluated only when called. By default all
        /// of them are evaluated.
        /// </summary>
        public virtual object EvaluateShortCircuit(Func<object>[] args)
        {
            object[] values = new object[args.Length];
            for (int i = 0; i < args.Length; i++)
                values[i] = args[i]();
            return Evaluate(values);
        }
    }

    /// <summary>
    /// Base of every function a parser calls.
    /// </summary>
    public abstract class FunctionBase : OperationBase
    {
        private int m_nMinArgs;
        private int m_nMaxArgs;

        /// <summary>
        /// A function taking from minArgs to maxArgs arguments.
        /// </summary>
        protected FunctionBase(string name, int minArgs, int maxArgs)
            : base(name)
        {
            m_nMinArgs = minArgs;
            m_nMaxArgs = maxArgs;
        }

        /// <summary>
        /// Tells whether the function takes this number of arguments.
        /// </summary>
        public virtual bool MultArgsSupported(int count)
        {
            return count >= m_nMinArgs && count <= m_nMaxArgs;
        }
    }

    /// <summary>
    /// Base of every operator a parser reads.
    /// </summary>
    public abstract class OperatorBase : OperationBase
    {
        private int m_nOperandsSupported;
        private int m_nPriority;

        /// <summary>
        /// An operator of one or two operands; a higher priority binds tighter.
        /// </summary>
        protected OperatorBase(string name, int operandsSupported, int priority)
            : base(name)
        {
            m_nOperandsSupported = operandsSupported;
            m_nPriority = priority;
        }

        public int OperandsSupported
        {
            get { return m_nOperandsSupported; }
        }

        public int Priority
        {
            get { return m_nPriority; }
        }

        public abstract OperatorType GetOperatorType();
    }

    /// <summary>
    /// Base of every named constant.
    /// </summary>
    public abstract class ConstantBase
    {
        private string m_sName;
        private object m_oValue;

        protected ConstantBase(string name, object value)
        {
            m_sName = name;
            m_oValue = value;
        }

        public string Name
        {
            get { return m_sName; }
        }

        public object Value
        {
            get { return m_oValue; }
        }
    }

    /// <summary>
    /// Type and number rules the built-in functions and operators share.
    /// </summary>
    internal static class TypeRules
    {
        /// <summary>
        /// A null or object type is not known before evaluation and passes every rule.
        /// </summary>
        public static bool IsUnknown(Type type)
        {
            return type == null || type == typeof(object);
        }

        public static bool IsNumber(Type type)
        {
            if (IsUnknown(type))
                return true;
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Byte:
                case TypeCode.SByte:
                case TypeCode.Int16:
                case TypeCode.UInt16:
                case TypeCode.Int32:
                case TypeCode.UInt32:
                case TypeCode.Int64:
                case TypeCode.UInt64:
                case TypeCode.Single:
                case TypeCode.Double:
                case TypeCode.Decimal:
                    return !type.IsEnum;
                default:
                    return false;
            }
        }

        public static bool IsString(Type type)
        {
            return IsUnknown(type) || type == typeof(string);
        }

        public static bool IsDate(Type type)
        {
            return IsUnknown(type) || type == typeof(DateTime);
        }

        public static bool IsBoolean(Type type)
        {
            return IsUnknown(type) || type == typeof(bool);
        }

        /// <summary>
        /// Gives the index of the first type that fails the rule, or -1.
        /// </summary>
        public static int FirstNot(Type[] types, Predicate<Type> rule)
        {
            for (int i = 0; i < types.Length; i++)
            {
                if (!rule(types[i]))
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// Two types are of one kind when both are numbers or both the same type; unknown passes.
        /// </summary>
        public static bool SameKind(Type first, Type second)
        {
            if (IsUnknown(first) || IsUnknown(second))
                return true;
            if (IsNumber(first) && IsNumber(second))
                return true;
            return first == second;
        }

        public static bool IsNumberValue(object value)
        {
            return value != null && IsNumber(value.GetType());
        }

        /// <summary>
        /// Compares numbers by value, strings ordinally and anything else as IComparable.
        /// </summary>
        public static int Compare(object first, object second)
        {
            if (IsNumberValue(first) && IsNumberValue(second))
            {
                if (first is decimal || second is decimal)
                    return Convert.ToDecimal(first).CompareTo(Convert.ToDecimal(second));
                return Convert.ToDouble(first).CompareTo(Convert.ToDouble(second));
            }
            if (first is string && second is string)
                return string.CompareOrdinal((string)first, (string)second);
            return ((IComparable)first).CompareTo(second);
        }

        /// <summary>
        /// Numbers are equal by value whatever their types; anything else by Equals.
        /// </summary>
        public static bool AreEqual(object first, object second)
        {
            if (IsNumberValue(first) && IsNumberValue(second))
                return Compare(first, second) == 0;
            return object.Equals(first, second);
        }

        /// <summary>
        /// Numbers are computed as decimal when any of them is decimal, else as double.
        /// </summary>
        public static bool HasDecimal(object[] values)
        {
            foreach (object value in values)
            {
                if (value is decimal)
                    return true;
            }
            return false;
        }
    }
}
