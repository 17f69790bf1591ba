using System;
using System.Collections;

namespace WELLATRO.Express.Pro
{
    /// <summary>
    /// Kinds of the items the tokenizer reads and the parser writes to the postfix list.
    /// </summary>
    public enum ItemType
    {
        Undef,
        Identifier,
        Number,
        Dot,
        NumberLiteral,
        ExpNumber,
        SignExpNumberLiteral,
        ExpNumberLiteral,
        OpeningVariableBracket,
        Variable,
        OpeningDateTime,
        DateTime,
        OpeningString,
        String,
        Operator,
        OpeningParen,
        ClosingParen,
        Comma,
        OpeningSquareBracket,
        ClosingSquareBracket,
        EOF,
        Literal,
        Constant,
        Function,
        Expression
    }

    /// <summary>
    /// Type of the numbers read from number literals.
    /// </summary>
    public enum StorageType
    {
        Double,
        Decimal
    }

    /// <summary>
    /// How a variable is written in an expression: plainly, only with an index, or both.
    /// </summary>
    public enum VariableIndexing
    {
        None,
        IndexOnly,
        IndexAndVariable
    }

    /// <summary>
    /// One member per built-in operator class.
    /// </summary>
    public enum OperatorType
    {
        plusModifier,
        minusModifier,
        plusOperator,
        minusOperator,
        multiplyOperator,
        divideOperator,
        modulusOperator,
        powerOperator,
        isLessThanOperator,
        isGreaterThanOperator,
        isEqualToOperator,
        isBasicEqualToOperator,
        isNotEqualToOperator,
        isBasicNotEqualToOperator,
        isLessThanOrEqualToOperator,
        isGreaterThanOrEqualToOperator,
        notOperator,
        notBasicOperator,
        xorOperator,
        bitwiseAndOperator,
        bitwiseInclusiveOrOperator,
        bitwiseExclusiveOrOperator,
        bitwiseCompliment,
        andOperator,
        andBasicOperator,
        orOperator,
        orBasicOperator
    }

    /// <summary>
    /// A token, and later an item of the postfix list.
    /// </summary>
    internal struct ItemInfo
    {
        public string token;
        public ItemType type;
        public int position;
        public int index;
        public object itemValue;
        public int indexValue;
        public int paramCount;
        public int paramPositionStart;
        public int paramPositionEnd;

        public FunctionBase GetFunction()
        {
            return (FunctionBase)itemValue;
        }

        public OperatorBase GetOperator()
        {
            return (OperatorBase)itemValue;
        }
    }

    /// <summary>
    /// A function call that is open while its arguments are parsed.
    /// </summary>
    internal struct FunctionInfo
    {
        public int parentCount;
        public int stackIndex;
        public int paramCount;
        public int paramPositionStart;
        public int paramPositionEnd;
    }

    /// <summary>
    /// One level of the postfix list while it is collapsed; the top level has no counts.
    /// </summary>
    internal class ItemStack
    {
        public ArrayList expr = new ArrayList();
        public int? OperandIndex;
        public int? ParamIndex;

        public ItemStack()
        {
        }

        public ItemStack(int paramCount)
        {
            ParamIndex = paramCount;
            OperandIndex = 1;
        }
    }

    /// <summary>
    /// A name the parser did not know, with every position it stands at.
    /// </summary>
    public class UnknownIdentifier
    {
        private string m_sName;
        private ArrayList m_aPosition = new ArrayList();

        public UnknownIdentifier(string name, int position)
        {
            m_sName = name;
            m_aPosition.Add(position);
        }

        public string Name
        {
            get { return m_sName; }
        }

        public ArrayList Position
        {
            get { return m_aPosition; }
        }

        public void AddPosition(int position)
        {
            m_aPosition.Add(position);
        }
    }

    /// <summary>
    /// The unknown names of an expression, in the order they were met.
    /// </summary>
    public class UnknownIdentifiers
    {
        private ArrayList m_aItems = new ArrayList();

        public int Count
        {
            get { return m_aItems.Count; }
        }

        public UnknownIdentifier this[int index]
        {
            get { return (UnknownIdentifier)m_aItems[index]; }
        }

        public void Add(UnknownIdentifier identifier)
        {
            m_aItems.Add(identifier);
        }
    }
}
