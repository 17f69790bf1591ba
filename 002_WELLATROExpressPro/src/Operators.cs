/*
 * Expression operators built as short inheritance chains: each base class holds the type check and
 * the evaluation, and each subclass changes only its symbol, priority, OperatorType tag and at
 * most one small override (Compute, Test, Equal or Decisive). Arithmetic shares MinusOperator's
 * choice between decimal and double, ordering shares IsLessThanOperator's TypeRules.Compare,
 * equality shares TypeRules.AreEqual, the bitwise operators share XorOperator's Boolean-or-integer
 * choice, and the logical operators share AndOperator, which also has a short circuit path taking
 * delegates. GetInvalidArgument gives the index of the first operand whose type is refused, or a
 * negative number when all pass.
 */
using System;

// Priorities, higher binds tighter: one-operand 12, ^ 11, * / % 10, + - 9, < > <= >= 8,
// == = != <> 7, & 6, !& 5, | 4, && And 3, Xor 2, || Or 1.
namespace WELLATRO.Express.Pro.Operators
{
    /// <summary>
    /// Unary plus: gives the number as it is.
    /// </summary>
    public class PlusModifier : OperatorBase
    {
        /// <summary>
        /// The public constructor chains to the protected one, which MinusModifier also calls with
        /// "-" to reuse the one-operand setup at priority 12.
        /// </summary>
        public PlusModifier() : this("+")
        {
        }

        protected PlusModifier(string name) : base(name, 1, 12)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.plusModifier;
        }

        /// <summary>
        /// Every operand must pass TypeRules.IsNumber; FirstNot yields the index of the first one
        /// that fails.
        /// </summary>
        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.FirstNot(types, TypeRules.IsNumber);
        }

        public override object Evaluate(object[] args)
        {
            // No conversion is made: the operand is returned with its own type, so +x of a decimal
            // stays decimal.
            return args[0];
        }
    }

    /// <summary>
    /// Unary minus: negates a number, as decimal or double.
    /// </summary>
    public class MinusModifier : PlusModifier
    {
        /// <summary>
        /// Keeps PlusModifier's numeric check and priority; only the symbol, the OperatorType tag
        /// and Evaluate change.
        /// </summary>
        public MinusModifier() : base("-")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.minusModifier;
        }

        public override object Evaluate(object[] args)
        {
            if (args[0] is decimal)
                return -(decimal)args[0];
            return -Convert.ToDouble(args[0]);
        }
    }

    /// <summary>
    /// "!": negates a Boolean.
    /// </summary>
    public class NotOperator : OperatorBase
    {
        public NotOperator() : this("!")
        {
        }

        /// <summary>
        /// Protected so NotBasicOperator can take the same check, result type and evaluation under
        /// the word "Not".
        /// </summary>
        protected NotOperator(string name) : base(name, 1, 12)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.notOperator;
        }

        public override Type ReturnType
        {
            get { return typeof(bool); }
        }

        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.FirstNot(types, TypeRules.IsBoolean);
        }

        public override object Evaluate(object[] args)
        {
            return !Convert.ToBoolean(args[0]);
        }
    }

    /// <summary>
    /// "Not": negates a Boolean.
    /// </summary>
    public class NotBasicOperator : NotOperator
    {
        public NotBasicOperator() : base("Not")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.notBasicOperator;
        }
    }

    /// <summary>
    /// "~": bitwise complement of an integer.
    /// </summary>
    public class BitwiseCompliment : OperatorBase
    {
        public BitwiseCompliment() : base("~", 1, 12)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.bitwiseCompliment;
        }

        public override Type ReturnType
        {
            get { return typeof(long); }
        }

        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.FirstNot(types, TypeRules.IsNumber);
        }

        public override object Evaluate(object[] args)
        {
            // Any number passes the check, so a fraction reaches Convert.ToInt64, which rounds to
            // the nearest integer, to even on a tie, before the complement: ~2.5 rounds to 2 and
            // gives -3.
            return ~Convert.ToInt64(args[0]);
        }
    }

    /// <summary>
    /// "-": subtracts numbers; also the base of the other numeric operators, which reckon in
    /// decimal when an operand is decimal and in double otherwise.
    /// </summary>
    public class MinusOperator : OperatorBase
    {
        /// <summary>
        /// Subtraction at priority 9, the same level that PlusOperator uses.
        /// </summary>
        public MinusOperator() : this("-", 9)
        {
        }

        /// <summary>
        /// Protected so the other arithmetic operators reuse the numeric check and the
        /// decimal-or-double dispatch under their own symbol and priority.
        /// </summary>
        protected MinusOperator(string name, int priority) : base(name, 2, priority)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.minusOperator;
        }

        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.FirstNot(types, TypeRules.IsNumber);
        }

        public override object Evaluate(object[] args)
        {
            // When TypeRules.HasDecimal reports true, both operands become decimal, else both
            // become double, and the matching virtual Compute runs; subclasses override only
            // Compute, so this one dispatch serves "+", "*", "/" and "%". Example: 5 - 2.5 with no
            // decimal operand gives the double 2.5.
            if (TypeRules.HasDecimal(args))
                return Compute(Convert.ToDecimal(args[0]), Convert.ToDecimal(args[1]));
            return Compute(Convert.ToDouble(args[0]), Convert.ToDouble(args[1]));
        }

        /// <summary>
        /// Decimal arithmetic raises OverflowException when the result is out of range, where the
        /// double form gives an infinity.
        /// </summary>
        protected virtual decimal Compute(decimal first, decimal second)
        {
            return first - second;
        }

        protected virtual double Compute(double first, double second)
        {
            return first - second;
        }
    }

    /// <summary>
    /// "+": adds numbers, or joins them as text when either operand is a string.
    /// </summary>
    public class PlusOperator : MinusOperator
    {
        public PlusOperator() : base("+", 9)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.plusOperator;
        }

        /// <summary>
        /// Widens the rule so each operand may be a number or a string; "a" + 1 passes the check.
        /// </summary>
        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.FirstNot(types, t => TypeRules.IsNumber(t) || TypeRules.IsString(t));
        }

        public override object Evaluate(object[] args)
        {
            // Strings are tested first: if either operand is a string, string.Concat joins the
            // ToString text of both, so "n" + 2 gives "n2". Otherwise base.Evaluate runs the
            // numeric dispatch, which calls the Compute overrides below.
            if (args[0] is string || args[1] is string)
                return string.Concat(args[0], args[1]);
            return base.Evaluate(args);
        }

        protected override decimal Compute(decimal first, decimal second)
        {
            return first + second;
        }

        protected override double Compute(double first, double second)
        {
            return first + second;
        }
    }

    /// <summary>
    /// "*": multiplies numbers.
    /// </summary>
    public class MultiplyOperator : MinusOperator
    {
        public MultiplyOperator() : base("*", 10)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.multiplyOperator;
        }

        protected override decimal Compute(decimal first, decimal second)
        {
            return first * second;
        }

        protected override double Compute(double first, double second)
        {
            return first * second;
        }
    }

    /// <summary>
    /// "/": divides numbers.
    /// </summary>
    public class DivideOperator : MinusOperator
    {
        public DivideOperator() : base("/", 10)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.divideOperator;
        }

        protected override decimal Compute(decimal first, decimal second)
        {
            // Decimal division by zero throws DivideByZeroException, while the double form below
            // gives an infinity or NaN.
            return first / second;
        }

        protected override double Compute(double first, double second)
        {
            return first / second;
        }
    }

    /// <summary>
    /// "%": remainder of a division.
    /// </summary>
    public class ModulusOperator : MinusOperator
    {
        public ModulusOperator() : base("%", 10)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.modulusOperator;
        }

        protected override decimal Compute(decimal first, decimal second)
        {
            // The remainder takes the sign of the first operand in both forms: -7 % 3 gives -1,
            // and 7 % -3 gives 1.
            return first % second;
        }

        protected override double Compute(double first, double second)
        {
            return first % second;
        }
    }

    /// <summary>
    /// "^": raises a number to a power, in double.
    /// </summary>
    public class PowerOperator : MinusOperator
    {
        public PowerOperator() : base("^", 11)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.powerOperator;
        }

        public override object Evaluate(object[] args)
        {
            // Both operands go straight to double and Math.Pow, bypassing MinusOperator's decimal
            // dispatch, so a decimal operand still yields a double: 2 ^ 0.5 gives about 1.414.
            return Math.Pow(Convert.ToDouble(args[0]), Convert.ToDouble(args[1]));
        }
    }

    /// <summary>
    /// "&lt;": compares two values of one kind; the base of the other ordering operators.
    /// </summary>
    public class IsLessThanOperator : OperatorBase
    {
        public IsLessThanOperator() : this("<")
        {
        }

        /// <summary>
        /// All four ordering operators share priority 8 through this constructor.
        /// </summary>
        protected IsLessThanOperator(string name) : base(name, 2, 8)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isLessThanOperator;
        }

        public override Type ReturnType
        {
            get { return typeof(bool); }
        }

        public override int GetInvalidArgument(Type[] types)
        {
            // Only the second position is blamed: when TypeRules.SameKind refuses the pair, index
            // 1 is reported, since the first operand sets the kind the second must match.
            return TypeRules.SameKind(types[0], types[1]) ? -1 : 1;
        }

        public override object Evaluate(object[] args)
        {
            // The comparison result is computed once here; each subclass overrides only Test to
            // turn it into its own answer.
            return Test(TypeRules.Compare(args[0], args[1]));
        }

        /// <summary>
        /// Tells whether the result of the comparison satisfies the operator.
        /// </summary>
        protected virtual bool Test(int comparison)
        {
            return comparison < 0;
        }
    }

    /// <summary>
    /// "&gt;".
    /// </summary>
    public class IsGreaterThanOperator : IsLessThanOperator
    {
        public IsGreaterThanOperator() : base(">")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isGreaterThanOperator;
        }

        protected override bool Test(int comparison)
        {
            return comparison > 0;
        }
    }

    /// <summary>
    /// "&lt;=".
    /// </summary>
    public class IsLessThanOrEqualToOperator : IsLessThanOperator
    {
        public IsLessThanOrEqualToOperator() : base("<=")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isLessThanOrEqualToOperator;
        }

        protected override bool Test(int comparison)
        {
            // Includes the zero case, so equal values give true for "<=" and ">=" but false for
            // "<" and ">".
            return comparison <= 0;
        }
    }

    /// <summary>
    /// "&gt;=".
    /// </summary>
    public class IsGreaterThanOrEqualToOperator : IsLessThanOperator
    {
        public IsGreaterThanOrEqualToOperator() : base(">=")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isGreaterThanOrEqualToOperator;
        }

        protected override bool Test(int comparison)
        {
            return comparison >= 0;
        }
    }

    /// <summary>
    /// "==": equality of two values of one kind; numbers by value. The base of the other
    /// equality operators.
    /// </summary>
    public class IsEqualToOperator : OperatorBase
    {
        public IsEqualToOperator() : this("==")
        {
        }

        /// <summary>
        /// Priority 7 for all four equality spellings; the subclasses pass only their symbol.
        /// </summary>
        protected IsEqualToOperator(string name) : base(name, 2, 7)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isEqualToOperator;
        }

        public override Type ReturnType
        {
            get { return typeof(bool); }
        }

        public override int GetInvalidArgument(Type[] types)
        {
            return TypeRules.SameKind(types[0], types[1]) ? -1 : 1;
        }

        public override object Evaluate(object[] args)
        {
            // AreEqual's answer is matched against Equal: for "==" and "=" Equal is true, so the
            // result is AreEqual itself; for "!=" and "<>" it is false, so unequal operands give
            // true.
            return TypeRules.AreEqual(args[0], args[1]) == Equal;
        }

        /// <summary>
        /// The equality the operator tests for.
        /// </summary>
        protected virtual bool Equal
        {
            get { return true; }
        }
    }

    /// <summary>
    /// "=".
    /// </summary>
    public class IsBasicEqualToOperator : IsEqualToOperator
    {
        /// <summary>
        /// Differs from "==" only in symbol and OperatorType tag.
        /// </summary>
        public IsBasicEqualToOperator() : base("=")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isBasicEqualToOperator;
        }
    }

    /// <summary>
    /// "!=".
    /// </summary>
    public class IsNotEqualToOperator : IsEqualToOperator
    {
        public IsNotEqualToOperator() : this("!=")
        {
        }

        /// <summary>
        /// Protected so IsBasicNotEqualToOperator can keep Equal false under "&lt;&gt;".
        /// </summary>
        protected IsNotEqualToOperator(string name) : base(name)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isNotEqualToOperator;
        }

        protected override bool Equal
        {
            get { return false; }
        }
    }

    /// <summary>
    /// "&lt;&gt;".
    /// </summary>
    public class IsBasicNotEqualToOperator : IsNotEqualToOperator
    {
        public IsBasicNotEqualToOperator() : base("<>")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.isBasicNotEqualToOperator;
        }
    }

    /// <summary>
    /// "Xor": exclusive or, logical on Booleans and bitwise on integers. The base of the
    /// bitwise operators.
    /// </summary>
    public class XorOperator : OperatorBase
    {
        /// <summary>
        /// The word operator sits at priority 2.
        /// </summary>
        public XorOperator() : this("Xor", 2)
        {
        }

        protected XorOperator(string name, int priority) : base(name, 2, priority)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.xorOperator;
        }

        public override int GetInvalidArgument(Type[] types)
        {
            // Each operand must first be a number or a Boolean; if both pass but
            // TypeRules.SameKind says they differ in kind, as in true Xor 1, the second operand is
            // reported, so a Boolean paired with a number is refused.
            int index = TypeRules.FirstNot(types, t => TypeRules.IsNumber(t) || TypeRules.IsBoolean(t));
            if (index < 0 && !TypeRules.SameKind(types[0], types[1]))
                return 1;
            return index;
        }

        public override object Evaluate(object[] args)
        {
            // The Boolean form runs only when both values are bool; otherwise both go through
            // Convert.ToInt64, which rounds fractions, and the integer Compute runs. Example: 6
            // Xor 3 gives 110 ^ 011 = 101, that is 5.
            if (args[0] is bool && args[1] is bool)
                return Compute((bool)args[0], (bool)args[1]);
            return Compute(Convert.ToInt64(args[0]), Convert.ToInt64(args[1]));
        }

        protected virtual bool Compute(bool first, bool second)
        {
            return first ^ second;
        }

        protected virtual long Compute(long first, long second)
        {
            return first ^ second;
        }
    }

    /// <summary>
    /// "&amp;": bitwise and, or logical and of Booleans.
    /// </summary>
    public class BitwiseAndOperator : XorOperator
    {
        /// <summary>
        /// Same checks and dispatch as Xor, at priority 6.
        /// </summary>
        public BitwiseAndOperator() : base("&", 6)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.bitwiseAndOperator;
        }

        protected override bool Compute(bool first, bool second)
        {
            return first & second;
        }

        protected override long Compute(long first, long second)
        {
            // Example: 6 & 3 gives 2. Both operands arrive already computed; unlike "&&" there is
            // no short circuit path.
            return first & second;
        }
    }

    /// <summary>
    /// "|": bitwise or, or logical or of Booleans.
    /// </summary>
    public class BitwiseInclusiveOrOperator : XorOperator
    {
        public BitwiseInclusiveOrOperator() : base("|", 4)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.bitwiseInclusiveOrOperator;
        }

        protected override bool Compute(bool first, bool second)
        {
            return first | second;
        }

        protected override long Compute(long first, long second)
        {
            // Example: 6 | 3 gives 7.
            return first | second;
        }
    }

    /// <summary>
    /// "!&amp;": bitwise exclusive or, or logical exclusive or of Booleans.
    /// </summary>
    public class BitwiseExclusiveOrOperator : XorOperator
    {
        /// <summary>
        /// No Compute override, so "!&amp;" computes the same exclusive or as "Xor", differing only
        /// in symbol, tag and priority 5.
        /// </summary>
        public BitwiseExclusiveOrOperator() : base("!&", 5)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.bitwiseExclusiveOrOperator;
        }
    }

    /// <summary>
    /// "&amp;&amp;": logical and; with short circuit the right operand is evaluated only when the
    /// left is true. The base of the other logical operators.
    /// </summary>
    public class AndOperator : OperatorBase
    {
        /// <summary>
        /// Symbol "&amp;&amp;" at priority 3.
        /// </summary>
        public AndOperator() : this("&&", 3)
        {
        }

        protected AndOperator(string name, int priority) : base(name, 2, priority)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.andOperator;
        }

        public override Type ReturnType
        {
            get { return typeof(bool); }
        }

        public override int GetInvalidArgument(Type[] types)
        {
            // Both operands must pass TypeRules.IsBoolean.
            return TypeRules.FirstNot(types, TypeRules.IsBoolean);
        }

        public override object Evaluate(object[] args)
        {
            bool first = Convert.ToBoolean(args[0]);
            // If the left value equals Decisive, it is the result; else the right value is. For
            // "&&" Decisive is false: false && x gives false, and true && x gives x.
            return first == Decisive ? first : Convert.ToBoolean(args[1]);
        }

        public override object EvaluateShortCircuit(Func<object>[] args)
        {
            // Same rule over delegates: args[1]() is invoked only when the left value does not
            // decide, so the right operand is not computed at all for false && x or true || x.
            bool first = Convert.ToBoolean(args[0]());
            return first == Decisive ? first : Convert.ToBoolean(args[1]());
        }

        /// <summary>
        /// The left value that decides the result alone.
        /// </summary>
        protected virtual bool Decisive
        {
            // False for "&&" and "And"; OrOperator overrides it to true.
            get { return false; }
        }
    }

    /// <summary>
    /// "And".
    /// </summary>
    public class AndBasicOperator : AndOperator
    {
        /// <summary>
        /// The word form shares priority 3 with "&amp;&amp;".
        /// </summary>
        public AndBasicOperator() : base("And", 3)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.andBasicOperator;
        }
    }

    /// <summary>
    /// "||": logical or; with short circuit the right operand is evaluated only when the left is
    /// false.
    /// </summary>
    public class OrOperator : AndOperator
    {
        public OrOperator() : this("||")
        {
        }

        /// <summary>
        /// Priority 1, the lowest; OrBasicOperator reuses this constructor for the word "Or".
        /// </summary>
        protected OrOperator(string name) : base(name, 1)
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.orOperator;
        }

        protected override bool Decisive
        {
            // With true: true || x gives true without x, and false || x gives x.
            get { return true; }
        }
    }

    /// <summary>
    /// "Or".
    /// </summary>
    public class OrBasicOperator : OrOperator
    {
        /// <summary>
        /// Same priority and Decisive value as "||".
        /// </summary>
        public OrBasicOperator() : base("Or")
        {
        }

        public override OperatorType GetOperatorType()
        {
            return OperatorType.orBasicOperator;
        }
    }
}
