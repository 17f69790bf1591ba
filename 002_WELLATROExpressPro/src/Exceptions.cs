/*
 * Defines the errors the expression library raises. Every parse error derives from ParseException,
 * which carries the offending token and its character position. EvaluateException and
 * DuplicateIdentifierException stand apart, deriving straight from ApplicationException. Each
 * parse error fixes its own message and passes position and token to the three-argument base
 * constructor; errors with no place in the text keep -1 and "". ExpressionTree.Call wraps
 * computing failures into EvaluateException, so a caller can tell a bad expression text from a
 * failure while computing it.
 */
using System;

namespace WELLATRO.Express.Pro.Exceptions
{
    /// <summary>
    /// Base of the errors Parse reports, with the token and character position where known.
    /// </summary>
    public class ParseException : ApplicationException
    {
        /// <summary>
        /// These defaults mean "not known": errors built with the message-only constructor keep ""
        /// and -1.
        /// </summary>
        private string m_sInvalidToken = "";
        private int m_nInvalidCharacterPosition = -1;

        /// <summary>
        /// Used for errors tied to no place in the text, such as an empty expression or a set of
        /// unknown variables.
        /// </summary>
        public ParseException(string message)
            : base(message)
        {
        }

        public ParseException(string message, int position, string token)
            : base(message)
        {
            m_nInvalidCharacterPosition = position;
            // A null token is stored as "", so InvalidToken never returns null.
            m_sInvalidToken = token == null ? "" : token;
        }

        /// <summary>
        /// The token in error, or "" when there is none.
        /// </summary>
        public string InvalidToken
        {
            get { return m_sInvalidToken; }
        }

        /// <summary>
        /// The zero-based character position of the error, or -1 when there is none.
        /// </summary>
        public int InvalidCharacterPosition
        {
            get { return m_nInvalidCharacterPosition; }
        }
    }

    public class UnexpectedSymbolException : ParseException
    {
        /// <summary>
        /// The offending character becomes a one-character token, e.g. symbol '#' at position 5
        /// gives InvalidToken "#" and InvalidCharacterPosition 5.
        /// </summary>
        public UnexpectedSymbolException(int position, char symbol)
            : base("Unexpected symbol.", position, symbol.ToString()) { }
    }

    public class InvalidCharacterInStringException : ParseException
    {
        public InvalidCharacterInStringException(int position, string token)
            : base("Invalid character in a string.", position, token) { }
    }

    public class InvalidNumberException : ParseException
    {
        public InvalidNumberException(int position, string token)
            : base("Invalid number.", position, token) { }
    }

    public class InvalidDateException : ParseException
    {
        public InvalidDateException(int position, string token)
            : base("Invalid date.", position, token) { }
    }

    public class UnknownVariableException : ParseException
    {
        public UnknownVariableException(int position, string token)
            : base("Unknown variable.", position, token) { }
    }

    public class EmptyExpressionException : ParseException
    {
        public EmptyExpressionException()
            : base("The expression is empty.") { }
    }

    public class InvalidOperatorLocationException : ParseException
    {
        public InvalidOperatorLocationException(int position, string token)
            : base("An operator is in a wrong place.", position, token) { }
    }

    public class InvalidTermLocationException : ParseException
    {
        public InvalidTermLocationException(int position, string token)
            : base("A term is in a wrong place.", position, token) { }
    }

    public class InvalidFunctionLocationException : ParseException
    {
        public InvalidFunctionLocationException(int position, string token)
            : base("A function is in a wrong place.", position, token) { }
    }

    public class UnknownFunctionException : ParseException
    {
        public UnknownFunctionException(int position, string token)
            : base("Unknown function.", position, token) { }
    }

    public class UnbalancedSquareBracketsException : ParseException
    {
        /// <summary>
        /// Bracket and parenthesis errors report only a position; the token stays empty.
        /// </summary>
        public UnbalancedSquareBracketsException(int position)
            : base("Unbalanced square brackets.", position, "") { }
    }

    public class IndexingNotSupportedException : ParseException
    {
        public IndexingNotSupportedException(int position, string token)
            : base("The variable does not support indexing.", position, token) { }
    }

    public class MissingSymbolException : ParseException
    {
        /// <summary>
        /// No position is given (-1); the symbol goes into both the message and the token, e.g. ')'
        /// gives "Missing closing symbol )." with InvalidToken ")".
        /// </summary>
        public MissingSymbolException(char symbol)
            : base("Missing closing symbol " + symbol + ".", -1, symbol.ToString()) { }
    }

    public class OperatorNotSupportedInTrialVersionException : ParseException
    {
        public OperatorNotSupportedInTrialVersionException(int position)
            : base("The operator is not supported in the trial version.", position, "") { }
    }

    public class FunctionNotSupportedInTrialVersionException : ParseException
    {
        public FunctionNotSupportedInTrialVersionException(int position)
            : base("The function is not supported in the trial version.", position, "") { }
    }

    public class IndexedVariableIsRequiredException : ParseException
    {
        public IndexedVariableIsRequiredException(int position, string token)
            : base("The variable must be written with an index.", position, token) { }
    }

    public class UnbalancedParenthesesException : ParseException
    {
        public UnbalancedParenthesesException(int position)
            : base("Unbalanced parentheses.", position, "") { }
    }

    public class WrongArgumentsNumberException : ParseException
    {
        /// <summary>
        /// The message is built from the name and count, e.g. "Max" and 3 give "Function Max does
        /// not take 3 argument(s).", and the function name becomes the token.
        /// </summary>
        public WrongArgumentsNumberException(int position, string functionName, int count)
            : base("Function " + functionName + " does not take " + count + " argument(s).", position, functionName) { }
    }

    public class UnknownVariablesException : ParseException
    {
        /// <summary>
        /// The identifiers that could not be resolved; this error has no single position, so the
        /// base keeps -1 and "".
        /// </summary>
        private UnknownIdentifiers m_cUnknownVariables;

        public UnknownVariablesException(UnknownIdentifiers unknownVariables)
            : base("The expression uses unknown variables.")
        {
            m_cUnknownVariables = unknownVariables;
        }

        public UnknownIdentifiers UnknownVariables
        {
            get { return m_cUnknownVariables; }
        }
    }

    public class InvalidArgumentTypeException : ParseException
    {
        private int m_nInvalidArgumentIndex;

        /// <param name="position">Character position of the argument.</param>
        /// <param name="argumentIndex">One-based index of the argument.</param>
        public InvalidArgumentTypeException(int position, int argumentIndex)
            : base("Argument " + argumentIndex + " has a type that can't be taken.", position, "")
        {
            // The same one-based number goes into the message and the property, e.g. 2 gives
            // "Argument 2 has a type that can't be taken."; this differs from the zero-based index
            // ExpressionTree.Validate reports.
            m_nInvalidArgumentIndex = argumentIndex;
        }

        public int InvalidArgumentIndex
        {
            get { return m_nInvalidArgumentIndex; }
        }
    }

    /// <summary>
    /// An expression tree could not be evaluated.
    /// </summary>
    public class EvaluateException : ApplicationException
    {
        /// <summary>
        /// Not a ParseException: it signals a failure while computing a parsed tree, not while
        /// reading its text.
        /// </summary>
        public EvaluateException(string message)
            : base(message) { }

        /// <summary>
        /// ExpressionTree.Call and ReadVariable use this form, keeping the original failure as
        /// InnerException.
        /// </summary>
        public EvaluateException(string message, Exception innerException)
            : base(message, innerException) { }
    }

    /// <summary>
    /// A variable, function, constant or operator was added under a name already taken.
    /// </summary>
    public class DuplicateIdentifierException : ApplicationException
    {
        /// <summary>
        /// Carries no name or position; the message is fixed.
        /// </summary>
        public DuplicateIdentifierException()
            : base("The name is already taken.") { }
    }
}
