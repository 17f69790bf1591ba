/*
 * Turns an infix expression string into an ExpressionTree whose formula is in postfix (reverse
 * Polish) order. Parse pulls tokens one at a time from GetNextToken and checks each one against
 * the token before it. It then hands the earlier token to the AddToPolsca overloads, which move
 * values to an output list and hold operators, functions and parentheses on a stack by priority.
 * The text is treated as if wrapped in one extra pair of parentheses: Parse starts with a
 * synthetic "(" and GetNextToken returns a synthetic ")" at the end of the text before EOF. After
 * the loop the stack is flushed, the tree is validated, and CollapseFunction regroups the operands
 * of short-circuit functions and operators into nested Expression items; SeparatorType fixes the
 * separators the tokenizer uses, and a lazily cloned variables cache is shared by every tree built
 * until the variables change.
 */
using System;
using System.Collections;
using System.Collections.Generic;


using WELLATRO.Express.Pro.Constants;
using WELLATRO.Express.Pro.Exceptions;
using WELLATRO.Express.Pro.Operators;

namespace WELLATRO.Express.Pro
{
    /// <summary>
    /// Parses string expressions into expression trees.
    /// </summary>
	public class Parser
	{
		#region Variables
        
        /// <summary>
        /// Opens and closes a date literal. The text between two of these characters is handed to
        /// DateTime.TryParse, and a missing closing one makes Parse throw MissingSymbolException.
        /// </summary>
        internal const char DateIdentifier = '#';
        /// <summary>
        /// Opens and closes a string literal. Inside the quotes, a quote directly after a backslash
        /// does not end the string, and the backslash stays in the value.
        /// </summary>
        internal const char StringIdentifier = '\"';
        /// <summary>
        /// A variable name may be written between these braces. Control characters inside are
        /// dropped and surrounding spaces are trimmed, so "{ rate }" names the variable rate.
        /// </summary>
        internal const char OpenVariableBracket = '{';
        internal const char CloseVariableBracket = '}';
        /// <summary>
        /// Square brackets follow an indexed variable and must enclose exactly one numeric literal,
        /// which becomes the index stored on that variable's output item.
        /// </summary>
        internal const char OpeningSquareBracket = '[';
        internal const char ClosingSquareBracket = ']';

        /// <summary>
        /// The two separator conventions. Setting SeparatorType applies the chosen pair to both the
        /// tokenizer and number parsing.
        /// </summary>
        public enum SeparatorTypes
        {
            /// <summary>
            /// Decimal comma with a semicolon list separator, so "f(1,5; 2)" passes the two
            /// arguments 1.5 and 2.
            /// </summary>
            CommaAndSemicolon = 0,
            /// <summary>
            /// Decimal point with a comma list separator. Every constructor applies this
            /// convention.
            /// </summary>
            DotAndComma
        }

        /// <summary>
        /// CLR type that matches StorageType. Only the StorageType setter changes it after
        /// construction.
        /// </summary>
        internal System.Type m_tStorageType = typeof(double);

        /// <summary>
        /// Holds the selected convention. The two separator fields below are filled in only when
        /// the SeparatorType setter runs, and every constructor runs it.
        /// </summary>
        private SeparatorTypes m_SeparatorType = SeparatorTypes.DotAndComma;
        private char m_NumberDecimalSeparator;
        private char m_ListSeparator;

        /// <summary>
        /// Text of the expression being parsed. Parse stores it here and GetNextToken reads it, so
        /// it is instance state that successive calls share.
        /// </summary>
        private string sStreamText = string.Empty;
        private const string sOperatorBeginLetters = "AaOoNn"; // First letters of the And, Or and Not operators.
        private FunctionsCollection m_cFunctions; //Contains the functions to be interpreted.
        private ConstantsCollection m_cConstants; //Contains the constants of interpretation.
        private OperatorsCollection m_cOperators; //Contains the operators.
        /// <summary>
        /// Registered variables. Variable tokens store their position in this collection as their
        /// item index.
        /// </summary>
        private VariablesCollection m_cVariables;
        /// <summary>
        /// Null means the snapshot must be rebuilt on the next Parse. The Changed handler of a
        /// parser-created variables collection sets it to null.
        /// </summary>
        private ExpressionVariablesCollection m_cVariablesCache; //The variables that extracts of the collection.
        /// <summary>
        /// Number format built from the decimal separator. IsNumber and IsDate pass it to TryParse,
        /// and the SeparatorType setter rebuilds it.
        /// </summary>
        private System.Globalization.NumberFormatInfo m_oNFI;
        /// <summary>
        /// Chooses between decimal and double parsing in IsNumber. It is read on every number
        /// token, so a change takes effect on the next Parse.
        /// </summary>
        private StorageType m_oStorageType;
        /// <summary>
        /// Copied into the And and Or operators and into the IIF, IF, And and Or functions when the
        /// built-in collections are created, so changing it later does not affect those instances.
        /// CollapseFunction groups operands only for items whose flag is set.
        /// </summary>
        private bool _IsShortCircuitSupported = true;
        #endregion
        #region Constructors
        /// <summary>
        /// Public constructor.
        /// Creates collections of constants, functions, operators and variables.
        /// </summary>
		public Parser()
		{
			// The built-in collections are filled before CheckName is attached to their add
			// events. As a result, the built-ins are not checked against one another or against
			// collections that do not exist yet.
			AddFunctionsCollection();
			AddOperatorsCollection();
			AddConstantsCollection();
			AddVariablesCollection();
            // Running the setter fills the decimal separator, the list separator and m_oNFI.
            // Without it the separators would be '\0' and m_oNFI would be null, even though the
            // backing field already holds DotAndComma.
            SeparatorType = SeparatorTypes.DotAndComma;
		}

        /// <summary>
        /// Public constructor.
        /// Creates collections of constants, functions, operators and variables.
        /// </summary>
        public Parser(bool IsShortCircuitSupported)
        {
            // Assigned before the collections are built, because AddOperatorsCollection and
            // AddFunctionsCollection copy this flag into their short-circuit items.
            this._IsShortCircuitSupported = IsShortCircuitSupported;
            AddFunctionsCollection();
            AddOperatorsCollection();
            AddConstantsCollection();
            AddVariablesCollection();
            SeparatorType = SeparatorTypes.DotAndComma;
        }

        /// <summary>
        /// Public constructor
        /// Sets collections wiht given value. Variable collection will be created by default.
        /// </summary>
        /// <param name="functionsCollection">Given functions collection.</param>
        /// <param name="constantsCollection">Given constants collection.</param>
        /// <param name="operatorsCollection">Given operators collection.</param>
        public Parser(FunctionsCollection functionsCollection, ConstantsCollection constantsCollection, OperatorsCollection operatorsCollection)
            : this(functionsCollection, constantsCollection, operatorsCollection, null)
        {}
        /// <summary>
        /// Public constructor.
        /// Sets collections with given values.
        /// </summary>
        /// <param name="functionsCollection">Given functions collection.</param>
        /// <param name="constantsCollection">Given constants collection.</param>
        /// <param name="operatorsCollection">Given operators collection.</param>
        /// <param name="variablesCollection">Given variables collection.</param>
        public Parser(FunctionsCollection functionsCollection,  ConstantsCollection constantsCollection, OperatorsCollection operatorsCollection, VariablesCollection variablesCollection)
        {
            // The given collections are used as they are. No CheckName handler is attached to them
            // here, and the short-circuit flag is not applied to their items.
            m_cFunctions = functionsCollection;
            m_cConstants = constantsCollection;
            m_cOperators = operatorsCollection;

            // A null collection is replaced by a new one that has the duplicate-name and
            // cache-clearing handlers. A given collection gets neither handler here, so changing
            // it does not clear the variables cache.
            if (variablesCollection == null)
                AddVariablesCollection();
            else
                m_cVariables = variablesCollection;

            SeparatorType = SeparatorTypes.DotAndComma;
        }
        #endregion
        #region Properties

        /// <summary>
        /// Sets or gets separator type.
        /// </summary>
        public Parser.SeparatorTypes SeparatorType
        {
            get
            {
                return m_SeparatorType;
            }
            set
            {
                m_SeparatorType = value;
                // GetNextToken tests the decimal separator before the list separator, so the two
                // must differ; each case keeps them distinct.
                switch(value)
                {
                    case SeparatorTypes.CommaAndSemicolon:
                        m_NumberDecimalSeparator = ',';
                        m_ListSeparator = ';';
                        break;
                    case SeparatorTypes.DotAndComma:
                        m_NumberDecimalSeparator = '.';
                        m_ListSeparator = ',';
                        break;
                    // Any value outside the two defined members throws ApplicationException.
                    default:
                        throw new System.ApplicationException("Separator type not supported.");
                }

                // A new NumberFormatInfo carries culture-independent defaults, and only its
                // decimal separator is changed. With CommaAndSemicolon, the text "3,5" therefore
                // parses as 3.5.
                m_oNFI = new System.Globalization.NumberFormatInfo();
                m_oNFI.NumberDecimalSeparator = NumberDecimalSeparator.ToString();
            }
        }


        /// <summary>
        /// Gets number decimal separator.
        /// </summary>
        public char NumberDecimalSeparator
        {
            get{ return m_NumberDecimalSeparator;}
        }


        /// <summary>
        /// Gets list separator.
        /// </summary>
        public char ListSeparator
        {
            get{ return m_ListSeparator;}
        }

        #endregion
        #region Methods
        /// <summary>
        /// Creates variables collection.
        /// </summary>
        private void AddVariablesCollection()
        {
            // VariableAdd runs CheckName, so a new variable cannot reuse any variable, function,
            // constant or operator name. Changed clears the cache, so the next Parse clones the
            // variables again.
            m_cVariables = new VariablesCollection();
            m_cVariables.VariableAdd += new VariablesCollection.AddEventHandler(CheckName);
            m_cVariables.Changed += new VariablesCollection.ChangedEventHandler(DeleteVariablesCache);
        }

        /// <summary>
        /// Creates constants collection.
        /// </summary>
		private void AddConstantsCollection()
		{
            // Each built-in constant is added before CheckName is attached at the end, so only
            // constants added later are checked against these names.
            m_cConstants = new ConstantsCollection();
			m_cConstants.Add(new NullConstant());
			m_cConstants.Add(new NaNConstant());
			m_cConstants.Add(new InfConstant());
			m_cConstants.Add(new PiConstant());
			m_cConstants.Add(new EConstant());
			m_cConstants.Add(new TrueConstant());
			m_cConstants.Add(new FalseConstant());			
			m_cConstants.Add(new YearConstant());
			m_cConstants.Add(new QuarterConstant());
			m_cConstants.Add(new MonthConstant());
			m_cConstants.Add(new DayOfYearConstant());
			m_cConstants.Add(new DayConstant());
			m_cConstants.Add(new WeekOfYearConstant());
			m_cConstants.Add(new WeekdayConstant());
			m_cConstants.Add(new HourConstant());
			m_cConstants.Add(new MinuteConstant());		
			m_cConstants.Add(new SecondConstant());
			m_cConstants.Add(new SystemConstant());
			m_cConstants.Add(new SundayConstant());
			m_cConstants.Add(new MondayConstant());
			m_cConstants.Add(new TuesdayConstant());
			m_cConstants.Add(new WednesdayConstant());
			m_cConstants.Add(new ThursdayConstant());
			m_cConstants.Add(new FridayConstant());
			m_cConstants.Add(new SaturdayConstant());
			m_cConstants.Add(new Jan1Constant());
			m_cConstants.Add(new FirstFourDaysConstant());
			m_cConstants.Add(new FirstFullWeekConstant());
			m_cConstants.Add(new BankersRoundingConstant());
			m_cConstants.Add(new MathRoundingConstant());                      
			m_cConstants.ConstantAdd += new ConstantsCollection.AddEventHandler(CheckName);
		}

        /// <summary>
        /// Creates operators collection.
        /// </summary>
        private void AddOperatorsCollection()
		{
            // IsOperator scans this list in order and takes the first entry whose name and operand
            // count both match. The order therefore decides which entry is found when two entries
            // share both.
            ArrayList array = new ArrayList();

            //Without infix notation.		
            array.Add(new PlusModifier());
            array.Add(new MinusModifier());             

            //With infix notation.
            array.Add(new PlusOperator());
            array.Add(new MinusOperator());
            array.Add(new MultiplyOperator());
            array.Add(new DivideOperator());
            array.Add(new ModulusOperator());
            array.Add(new PowerOperator());
            array.Add(new IsLessThanOperator());
            array.Add(new IsGreaterThanOperator());
            array.Add(new IsEqualToOperator());
            array.Add(new IsBasicEqualToOperator());
            array.Add(new IsNotEqualToOperator());
            array.Add(new IsBasicNotEqualToOperator());
            array.Add(new IsLessThanOrEqualToOperator());
            array.Add(new IsGreaterThanOrEqualToOperator());
            array.Add(new NotOperator());
            array.Add(new NotBasicOperator());
            array.Add(new XorOperator());
            array.Add(new BitwiseAndOperator());
            array.Add(new BitwiseInclusiveOrOperator());
            array.Add(new BitwiseExclusiveOrOperator());
            array.Add(new BitwiseCompliment());

            // The four And and Or operators take the short-circuit flag. CollapseFunction reads it
            // to turn each of their two operands into a separate item.
            AndOperator aop = new AndOperator();
            aop.IsShortCircuitSupported = _IsShortCircuitSupported;
            array.Add(aop);
            
            AndBasicOperator anop = new AndBasicOperator();
            anop.IsShortCircuitSupported = _IsShortCircuitSupported;
            array.Add(anop);

            OrOperator oop = new OrOperator();
            oop.IsShortCircuitSupported = _IsShortCircuitSupported;
            array.Add(oop);

            OrBasicOperator obop = new OrBasicOperator();
            obop.IsShortCircuitSupported = _IsShortCircuitSupported;
            array.Add(obop);
            
            // The list is wrapped only after every built-in has been added, and CheckName then
            // guards later additions.
            m_cOperators = new OperatorsCollection(array);
            m_cOperators.OperatorAdd += new OperatorsCollection.AddEventHandler(CheckName);
        }

        /// <summary>
        /// Creates functions collection.
        /// </summary>
        private void AddFunctionsCollection()
		{
            m_cFunctions = new FunctionsCollection();                        
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.AbsFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ArcCosFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ArcCotFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ArcCscFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ArcSecFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ArcSinFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ArcTanFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.CeilingFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.CosFunction());                  
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HCosFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.CotFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HCotFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.CscFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HCscFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ExpFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.FloorFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.IntFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.LnFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.LogFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.Log10Function());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.NegFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.PowerFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.RootFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.RandomFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.SecFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HSecFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.SinFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HSinFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.SqrtFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.SumFunction());            
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.TanFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HTanFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.MinFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.MaxFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.RoundFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.CountFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.AverageFunction());
            
            // The IIF, IF, And and Or functions take the short-circuit flag. When it is set,
            // CollapseFunction turns each of their arguments into a separate item.
            Functions.IIFFunction iiff = new WELLATRO.Express.Pro.Functions.IIFFunction();
            iiff.IsShortCircuitSupported = _IsShortCircuitSupported;
            m_cFunctions.Add(iiff);
            
            Functions.IFFunction iff = new WELLATRO.Express.Pro.Functions.IFFunction();
            iff.IsShortCircuitSupported = _IsShortCircuitSupported;
            m_cFunctions.Add(iff);
            
            Functions.AndFunction af = new WELLATRO.Express.Pro.Functions.AndFunction();
            af.IsShortCircuitSupported = _IsShortCircuitSupported;
            m_cFunctions.Add(af);
            
            Functions.OrFunction of = new WELLATRO.Express.Pro.Functions.OrFunction();
            of.IsShortCircuitSupported = _IsShortCircuitSupported;
            m_cFunctions.Add(of);
            
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.NowFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.TodayFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.YearFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.MonthFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.DayFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.WeekDayFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.HourFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.MinuteFunction());		
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.SecondFunction());			
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.DateAddFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.DateDiffFunction());			
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.DatePartFunction());			
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.DateFunction());			
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.FormatFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.LenFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.LeftFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.MidFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.SubstituteFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.LowerFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.UpperFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.TrimFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.InFunction());
			m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.ToNumberFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.FindFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.IsDBNullFunction());
            m_cFunctions.Add(new WELLATRO.Express.Pro.Functions.IsNullFunction());
			
            // Attached last, so only functions added later are checked for duplicate names.
            m_cFunctions.FunctionAdd += new FunctionsCollection.AddEventHandler(CheckName);
		}		
		
        /// <summary>
        /// Gets parser collection of variables.
        /// </summary>
        public VariablesCollection Variables
        {
            // Returns the live collection. Changes to it reach later parses only after the cache
            // is cleared, which happens through its Changed event when this parser created it.
            get{return m_cVariables;}
        }

        /// <summary>
        /// Gets parser collection of functions.
        /// </summary>
        public FunctionsCollection Functions
        {
            get{return m_cFunctions;}
        }

        /// <summary>
        /// Gets parser collection of constants.
        /// </summary>
        public ConstantsCollection Constants
        {
            get{return m_cConstants;}
        }

        /// <summary>
        /// Gets parser collection of operators.
        /// </summary>
        public OperatorsCollection Operators
        {
            get{return m_cOperators;}
        }

        /// <summary>
        /// Gets or sets parser StorageType.
        /// </summary>
        public StorageType StorageType
        {
            // Setting StorageType also sets m_tStorageType. A value other than Double or Decimal
            // leaves m_tStorageType unchanged, and IsNumber then parses numbers as double.
            get{return m_oStorageType;}
            set
            {
                m_oStorageType = value;
                switch(m_oStorageType)
                {
                    case WELLATRO.Express.Pro.StorageType.Double:
                        m_tStorageType = typeof(double);
                        break;
                    case WELLATRO.Express.Pro.StorageType.Decimal:
                        m_tStorageType = typeof(decimal);
                        break;
                }
            }
        }
        #endregion
        #region PraseTokens
        /// <summary>
        /// Gets next token in string expression being analized.
        /// </summary>
        /// <param name="nPos">String position</param>
        /// <returns>Token that was extracted from string expression.</returns>
        private ItemInfo GetNextToken(ref int nPos, bool bCollectUnknownVariables)
		{
            // Scans one token starting at nPos and leaves nPos just past it. Leading spaces and
            // control characters are skipped, and the first remaining character picks the branch.
            // Numbers, dates and strings are converted to Literal tokens at the end. Past the text
            // it returns a synthetic ")" once, when nPos equals the length, and EOF on every later
            // call; this closes the synthetic "(" that Parse starts with.
            ItemInfo token;
            token = new ItemInfo();
            token.token = "";
            token.type = ItemType.Undef;           
			bool bBreak = false;	
			char cSymbol = ' ';
			
			if (nPos < sStreamText.Length)
			{
				cSymbol = sStreamText[nPos];			
				// Spaces and the control characters accepted by IsEscapeCharacter separate tokens,
				// so they are skipped here.
				while (cSymbol == ' ' || IsEscapeCharacter(cSymbol))	
				{
					nPos++;
					if (nPos >= sStreamText.Length)
						break;
					else
						cSymbol = sStreamText[nPos];							
				}									
				// Only blanks were left, so the end of the text is reached here: nPos jumps to
				// length + 1 and the synthetic ")" is returned. For "1 ", the second call skips
				// the space to nPos 2, returns ")" with nPos 3, and the third call returns EOF.
				if (nPos == sStreamText.Length && (cSymbol == ' ' || IsEscapeCharacter(cSymbol)))
				{
					nPos++;
					token.type = ItemType.ClosingParen;
					token.token = ")";
					return token;	
				}
			}
			else
			{
				// nPos equal to the length yields the synthetic ")" once and moves nPos to length
				// + 1, after which every call returns EOF.
				if (nPos == sStreamText.Length)
				{
					token.type = ItemType.ClosingParen;
					token.token = ")";
					nPos++;
					return token;
				}								
				else if (nPos >= sStreamText.Length + 1)
				{
					token.type = ItemType.EOF;
					nPos++;
					return token;									
				}
			}									
			
			// Identifiers start with a letter or underscore and continue with letters, digits or
			// underscores, and Parse resolves them later. A decimal separator inside one throws,
			// so with DotAndComma the text "a.b" is rejected at the dot.
			if (IsLetter(cSymbol))
			{
				token.type = ItemType.Identifier;
                token.position = nPos;
                do
				{								
					cSymbol = sStreamText[nPos];					
					if (IsLetter(cSymbol) || char.IsDigit(cSymbol))
					{				
						token.token = token.token + cSymbol;
					}
					else if (cSymbol == m_NumberDecimalSeparator)
					{    
						throw new UnexpectedSymbolException(nPos, cSymbol);
					}
					else 
						break;
					nPos++;
				}while (nPos < sStreamText.Length);
			}
			else if (char.IsDigit(cSymbol) || cSymbol == m_NumberDecimalSeparator)
			{
				token.type = ItemType.Number;
                token.position = nPos;
                do
				{		
					cSymbol = sStreamText[nPos];
					if (char.IsDigit(cSymbol))
					{
						// A digit is accepted only in the listed states. ExpNumber is not among
						// them, so the digits of an exponent must come after its sign.
						switch(token.type)
						{
							case ItemType.Number:
							case ItemType.NumberLiteral:
							case ItemType.ExpNumberLiteral:
								break;
							case ItemType.Dot:
								token.type = ItemType.NumberLiteral;
								break;										
							case ItemType.SignExpNumberLiteral:
								token.type = ItemType.ExpNumberLiteral;
								break;																						
							default:
								bBreak = true;
								break;
						}			
					}
					else if (cSymbol == m_NumberDecimalSeparator)
					{																				
						// Only one decimal separator is taken, and only before any exponent. A
						// leading separator, as in ".5", moves the fresh Number state to Dot, and
						// the 5 then makes it NumberLiteral.
						if (token.type == ItemType.Number)
						{
							token.type = ItemType.Dot;
						}
						else 
							bBreak = true;
					}                    
					else
					{
						switch(cSymbol)
						{
							case 'e':
							case 'E':
								// e or E starts an exponent only after a digit. In "1.e" the token
								// stops before the e because the Dot state does not accept it.
								if (token.type == ItemType.Number || token.type == ItemType.NumberLiteral)
									token.type = ItemType.ExpNumber;
								else
									bBreak = true;
								break;								
							case '+':
							case '-':							
                                // A sign belongs to the number only right after e or E. Anywhere
                                // else it ends the token, so in "2-1" the minus is read next as an
                                // operator.
                                if (token.type == ItemType.ExpNumber)
									token.type = ItemType.SignExpNumberLiteral;
								else
									bBreak = true;
								break;
							default:
                                bBreak = true;
								break;						
						}
					}	
					// The character that stopped the scan stays at nPos for the next call.
					if (bBreak)
						break;
					else
					{
						nPos++;					
						token.token = token.token + cSymbol;
					}
                }while (nPos < sStreamText.Length);		
            }
			else if (cSymbol == OpenVariableBracket)
			{
				// The type stays OpeningVariableBracket unless a closing brace is found, and Parse
				// rejects that type with InvalidTermLocationException.
				token.type = ItemType.OpeningVariableBracket;
                token.position = nPos;
				nPos++;			
				while (nPos < sStreamText.Length)
				{							
					cSymbol = sStreamText[nPos];																	
					if (cSymbol == CloseVariableBracket)
					{
						nPos++;
						token.type = ItemType.Variable;
						// The name is trimmed only when the closing brace has been found.
						token.token = token.token.Trim();
						break;
					}
					else 
					{
						if (!IsEscapeCharacter(cSymbol))
							token.token = token.token + cSymbol;
					}					
					nPos++;					
				}									
			}
			else if (cSymbol == DateIdentifier)			
			{
				// The type stays OpeningDateTime if no closing # follows, and Parse reports that
				// as MissingSymbolException. The characters between the two # are kept unchanged.
				token.type = ItemType.OpeningDateTime;
                token.position = nPos;
				nPos++;			
				while (nPos < sStreamText.Length)
				{							
					cSymbol = sStreamText[nPos];																	
					if (cSymbol == DateIdentifier)
					{
						nPos++;
						token.type = ItemType.DateTime;
						break;
					}
					else 
						token.token = token.token + cSymbol;					
					nPos++;			
				}				
			}
			else if (cSymbol == StringIdentifier)			
			{
				// The type stays OpeningString if no closing quote follows, and Parse reports that
				// as MissingSymbolException.
				token.type = ItemType.OpeningString;
                token.position = nPos;
				nPos++;			
				while (nPos < sStreamText.Length)
				{							
					cSymbol = sStreamText[nPos];																	
					// A quote ends the string unless the character before it is a backslash. That
					// backslash is already in the collected text, so the characters a\"b between
					// the quotes give the value a\"b. A control character inside the quotes throws
					// InvalidCharacterInStringException.
					if (cSymbol != StringIdentifier || sStreamText[nPos - 1] == '\\')
					{
                        if (!IsEscapeCharacter(cSymbol))
						    token.token = token.token + cSymbol;
                        else
                            throw new InvalidCharacterInStringException(nPos, token.token);
					}
					else
					{
						nPos++;
						token.type = ItemType.String;
						break;
					}						
					nPos++;		
				}				
			}
			else if (IsOperator(cSymbol))
			{				
				// Operators are one character long, or two when the next character completes a
				// known pair: "<=", "<>", "==", ">=", "!=", "!&", "&&" and "||". nPos is first
				// moved past the next character and then moved back when that character is not
				// part of a pair.
				token.type = ItemType.Operator;
				token.token = token.token + cSymbol;
                token.position = nPos;
                nPos++;
				if (nPos < sStreamText.Length)
				{
                    cSymbol = sStreamText[nPos];													
                    nPos++;
                    switch(token.token[0])
                    {
                        case '<':
                            if (cSymbol == '=' || cSymbol == '>')
                                token.token = token.token + cSymbol;
                            else
                                nPos--;
                            break;
                        case '=':
                        case '>':
                            if (cSymbol == '=')
                                token.token = token.token + cSymbol;
                            else
                                nPos--;
                            break;
                        case '!':
                            if (cSymbol == '=' || cSymbol == '&')
                                token.token = token.token + cSymbol;
                            else
                                nPos--;
                            break;
                        case '&':
                            if (cSymbol == '&')
                                token.token = token.token + cSymbol;
                            else
                                nPos--;
                            break;
                        case '|':
                            if (cSymbol == '|')
                                token.token = token.token + cSymbol;
                            else
                                nPos--;
                            break;
                        default:
                            nPos--;
                            break;
                    }
				}
			}           
			else if (cSymbol == '(')
			{
				token.type = ItemType.OpeningParen;			
                token.token = cSymbol.ToString();
                token.position = nPos;
                nPos++;				
			}
			else if (cSymbol == ')')
			{
				token.type = ItemType.ClosingParen;				
                token.token = cSymbol.ToString();
                token.position = nPos;
                nPos++;				
			}
			else if (cSymbol == m_ListSeparator)
			{
				token.type = ItemType.Comma;
                token.token = cSymbol.ToString();
                token.position = nPos;
                nPos++;				
			}
            else if(cSymbol == OpeningSquareBracket)
            {
                token.type = ItemType.OpeningSquareBracket;
                token.token = cSymbol.ToString();
                token.position = nPos;
                nPos++;
            }
            else if (cSymbol == ClosingSquareBracket)
            {
                token.type = ItemType.ClosingSquareBracket;
                token.token = cSymbol.ToString();
                token.position = nPos;
                nPos++;
            }			
			else
			{
				// Any other character throws, reporting its position.
				throw new UnexpectedSymbolException(nPos, cSymbol);
			}
			//If token type is Number, Date or String creates Literal.			
			switch(token.type)
			{
				// Only complete number states are converted. IsNumber stores the parsed value in
				// itemValue, and a failed parse throws InvalidNumberException at the token's start
				// position.
				case ItemType.Number:
				case ItemType.NumberLiteral:
				case ItemType.ExpNumberLiteral:
					if (!IsNumber(ref token))
						throw new InvalidNumberException(token.position, token.token);
                    token.type = ItemType.Literal;
                    break;
                case ItemType.DateTime:
					if (!IsDate(ref token))
						throw new InvalidDateException(token.position, token.token);
					token.type = ItemType.Literal;
					break;
				case ItemType.String:
			        // The string value is the raw text between the quotes.
			        token.itemValue = token.token;
					token.type = ItemType.Literal;									
					break;
                case ItemType.Variable:
                    // Braced variables are looked up only among variables, not constants. An
                    // unknown name throws, or becomes an Identifier when unknown names are being
                    // collected, so that Parse records it.
                    token.index = m_cVariables.Search(token.token);
                    if (token.index <= -1)
                    {
                        if (!bCollectUnknownVariables)
                            throw new UnknownVariableException(token.position, token.token);
                        else
                            token.type = ItemType.Identifier;
                    }

                    break;
                // Bare identifiers stay unresolved here. Parse decides from the neighbouring token
                // whether each one is a variable, a constant, a function or a word operator.
                case ItemType.Identifier:
                    break;
            }

            return token;
		}
        #endregion
        #region Parsing



        /// <summary>
        /// Parses with unknown names treated as errors, so the first unknown variable throws
        /// UnknownVariableException.
        /// </summary>
        public ExpressionTree Parse(string Text)
        {
            return Parse(Text, false);
                
        }

        /// <summary>
        /// Parses expression.
        /// </summary>
        /// <param name="Text">Expression as string to parse.</param>
        /// <param name="bCollectUnknownVariables">Indicates should unknown identifiers be extracted from parsed formula and 
        /// returned as unknown variables.</param>
        /// <returns>Expression tree containing polish formula to be evaluated later on or if 
        /// bCollectUnknownVariables is specified unknown variables as identifiers.</returns>
        public ExpressionTree Parse(string Text, bool bCollectUnknownVariables)
		{									
			// When bCollectUnknownVariables is set, this list collects each unknown name together
			// with all its positions.
			UnknownIdentifiers unknownIdentifierList = new UnknownIdentifiers();
			
			// Text that is empty or whitespace-only has no tokens and is rejected before any
			// scanning.
			if (Text.Trim() == "")
				throw new EmptyExpressionException();
			int nPos = 0;
			// Depth of open parentheses, including the synthetic outer "(", so a depth of 1 means
			// top level.
			int nCountParenthesis = 0;
            // Position of the first real "(", recorded when the depth goes from 1 to 2. It is
            // reported if parentheses are still open at the end.
            int firstParenthesis = -1;
			// Set by "()", so the function whose call closes next gets zero arguments instead of
			// one.
			bool bUnnecessaryParenthesis = false;
			// True between "[" and "]". Nesting is not allowed, and nSquareBracketParenthesis
			// keeps the position of the last "[" for error messages.
			bool bSquareBracketParenthesis = false;
			int nSquareBracketParenthesis = -1;
			FunctionInfo Function;
			ItemInfo Item;
			// parsedExpression is the postfix output. stack holds pending operators, functions and
			// "(" markers, and functionStack holds one FunctionInfo per open function call.
			ArrayList parsedExpression = new ArrayList(0);
			ArrayList stack = new ArrayList(0);
            ArrayList functionStack = new ArrayList(0);

            // The cache is cloned from the variables once and reused by later parses until a
            // change to the variables sets it to null. The lock covers only this check and
            // rebuild.
            lock (this) 
            {
                if (m_cVariablesCache == null)
                {
                    RecreateVariablesCache();
                }
            }
			// GetNextToken reads this field, so the text must be stored before the first token is
			// requested.
			sStreamText = Text;

            // Used in looping.
            ItemInfo previousToken, nextToken;
            // The loop keeps one token of lookbehind: each pass reads nextToken, checks it against
            // previousToken, and then emits previousToken. A synthetic "(" serves as the first
            // previousToken and pairs with the ")" that GetNextToken returns at the end of the
            // text.
            previousToken = new ItemInfo();
            nextToken = new ItemInfo();
            nextToken.type = ItemType.OpeningParen;
            nextToken.token = "(";
            
            //Array list position value.
			int pavPos = 0;
			// Indicates variable or constant was found in expression that supports indexing.
			bool bVarConstIndexSupported = false;
			do
			{
				previousToken = nextToken;
                nextToken = GetNextToken(ref nPos, bCollectUnknownVariables);
				// Checks that nextToken may follow previousToken, resolving names and operator
				// arity along the way. The ref arguments rewrite the index and type of the token
				// being checked.
				switch(nextToken.type)
				{                    
					// An operator after "(", a list separator or another operator must be a
					// one-operand entry; after a value it must be a two-operand entry. In "-a" the
					// minus follows the synthetic "(" and is looked up with one operand, while in
					// "b-a" it follows a variable and is looked up with two.
					case ItemType.Operator:
						switch(previousToken.type)
						{
                                                    // A name before an operator must be a variable or a
                                                    // constant. IsVariable rewrites previousToken to
                                                    // that type and index so that it is emitted
                                                    // correctly. When unknown names are being collected
                                                    // the name may stay unknown, but the operator must
                                                    // then be a two-operand one.
                                                    case ItemType.Identifier:
                                                        if (!IsVariable(previousToken.token, ref previousToken.index, ref previousToken.type))
                                                        {
                                                            if (!bCollectUnknownVariables)
                                                                throw new UnknownVariableException(previousToken.position, previousToken.token);
                                                            else if (!IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 2))
                                                                throw new InvalidOperatorLocationException(nextToken.position, nextToken.token);
                                                        }
                                                        break;
							case ItemType.OpeningParen:
							case ItemType.Comma:                            
							case ItemType.Operator:
								if (!IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 1))
									throw new InvalidOperatorLocationException(nextToken.position, nextToken.token);
								break;
							case ItemType.ClosingParen:
							case ItemType.ClosingSquareBracket:
							case ItemType.Literal: 
							case ItemType.Constant: 
							case ItemType.Variable:                           
								if (!IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 2))
									throw new InvalidOperatorLocationException(nextToken.position, nextToken.token);
								break;                            
							default:
								throw new InvalidTermLocationException(previousToken.position, previousToken.token);                            
						}
						break;
					// Inside the brackets of an indexed variable, the literal must be the index
					// that comes right after "[".
					case ItemType.Literal:
						if (bVarConstIndexSupported && previousToken.type != ItemType.OpeningSquareBracket)
							throw new InvalidTermLocationException(previousToken.position, previousToken.token);
						switch(previousToken.type)
						{
							case ItemType.OpeningParen:
							case ItemType.OpeningSquareBracket:
							case ItemType.Comma:
							case ItemType.Operator:
								break;
                            // A literal may follow a name only when that name is a one-operand
                            // word operator.
                            case ItemType.Identifier:
                                if (!IsOperator(previousToken.token, ref previousToken.index, ref previousToken.type, 1))
                                    throw new InvalidTermLocationException(previousToken.position, previousToken.token);
                                break;
                            default:
								throw new InvalidTermLocationException(previousToken.position, previousToken.token);                            								
						}
						break;
                    // A bare name is resolved from what precedes it. After a value it must be a
                    // two-operand word operator, and a function name there gets its own exception.
                    // After "(", a separator or an operator it may be a one-operand word operator,
                    // a variable, a constant or a function; a function name stays an Identifier
                    // until a following "(" confirms the call.
                    case ItemType.Identifier:
                        switch (previousToken.type)
                        {
                            // Two names in a row are allowed only while unknown names are being
                            // collected. The check further down still rejects the pair unless the
                            // second name is a two-operand operator.
                            case ItemType.Identifier:
                                if (!bCollectUnknownVariables)
                                    throw new InvalidTermLocationException(previousToken.position, previousToken.token);
                                break;
                            case ItemType.ClosingParen:
                            case ItemType.ClosingSquareBracket:
                            case ItemType.Literal:
                            case ItemType.Constant:
                            case ItemType.Variable:
                                if (!IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 2))
                                {
                                    if (IsFunction(nextToken.token, ref nextToken.index, ref nextToken.type))
                                        throw new InvalidFunctionLocationException(nextToken.position, nextToken.token);
                                    else
                                        throw new InvalidTermLocationException(nextToken.position, nextToken.token);
                                }
                                break;
                            case ItemType.OpeningParen:
                            case ItemType.Comma:
                            case ItemType.Operator:
                                if (!IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 1)
                                    && !IsVariable(nextToken.token, ref nextToken.index, ref nextToken.type))
                                {
                                    if (IsFunction(nextToken.token, ref nextToken.index, ref nextToken.type))    
                                        nextToken.type = ItemType.Identifier;
                                    else if (IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 2)
                                        && !bCollectUnknownVariables)
                                        throw new InvalidOperatorLocationException(nextToken.position, nextToken.token);
                                }
                                    break;
                            default:
                                throw new InvalidTermLocationException(nextToken.position, nextToken.token);
                        }
                        break;
					// A "(" after a name makes that name a function call. IsFunction converts
					// previousToken to Function so that it is pushed onto the stack, and an
					// unknown name throws UnknownFunctionException.
					case ItemType.OpeningParen:
						switch(previousToken.type)
						{
							case ItemType.OpeningParen:
							case ItemType.Comma:
							case ItemType.Function:
							case ItemType.Operator:	
								break;	
                            case ItemType.Identifier:
                                if (!IsFunction(previousToken.token, ref previousToken.index, ref previousToken.type))
                                    throw new UnknownFunctionException(previousToken.position, previousToken.token);
                                break;
                            default:
								throw new InvalidTermLocationException(nextToken.position, nextToken.token);                            								
						}
						break;
					// A ")" or a list separator must end a value. A name in that place must be a
					// variable or a constant, which IsVariable writes back into previousToken,
					// unless unknown names are being collected. Two separators in a row, or a
					// separator directly before ")", throw.
					case ItemType.ClosingParen:
					case ItemType.Comma:
						switch(previousToken.type)
						{                             
							case ItemType.ClosingParen:
							case ItemType.ClosingSquareBracket:
							case ItemType.Literal:
							case ItemType.Constant:
                            case ItemType.Variable:
                                break;   
							case ItemType.Identifier:
                                if (!IsVariable(previousToken.token, ref previousToken.index, ref previousToken.type)
                                    && !bCollectUnknownVariables)
                                    throw new UnknownVariableException(previousToken.position, previousToken.token);
                                break;
                            // ")" right after "(" marks an empty argument list. A list separator
                            // there, as in "f(,1)", is an empty leading argument and is rejected.
                            case ItemType.OpeningParen:
								if (nextToken.type == ItemType.Comma)
									throw new InvalidTermLocationException(nextToken.position, nextToken.token);
								// Marks an empty argument list. The next function call that closes
								// reads this flag.
								bUnnecessaryParenthesis = true;
								break;					
							case ItemType.Comma:
								throw new InvalidTermLocationException(nextToken.position, nextToken.token);																		
							default:
								throw new InvalidTermLocationException(previousToken.position, previousToken.token);                            								
						}
						break;
					// Only a variable token may be indexed, and a second "[" before the "]"
					// throws.
					case ItemType.OpeningSquareBracket:
						if (bSquareBracketParenthesis)
							throw new UnbalancedSquareBracketsException(nSquareBracketParenthesis);
						bSquareBracketParenthesis = true;
						switch(previousToken.type)
						{
							case ItemType.Variable:
							if (!IsVariable(previousToken.token, ref previousToken.index, ref previousToken.type))
							{
                                if (!bCollectUnknownVariables)
                                    throw new UnknownVariableException(previousToken.position, previousToken.token);
                                else if (!IsVariable(previousToken.token, VariableIndexing.IndexOnly)
                                    && !IsVariable(previousToken.token, VariableIndexing.IndexAndVariable))
                                    throw new IndexingNotSupportedException(previousToken.position, previousToken.token);
							}
							// Kept for the error raised if this bracket is never closed.
							nSquareBracketParenthesis = nextToken.position;
							break;														
							default:
								throw new InvalidTermLocationException(nextToken.position, nextToken.token);                            								
						}
						break;
					// A "]" needs an open "[" and must follow the index literal.
					case ItemType.ClosingSquareBracket:
						if (!bSquareBracketParenthesis)
                            throw new UnbalancedSquareBracketsException(nextToken.position);                                
						bSquareBracketParenthesis = false;
						switch(previousToken.type)
						{	
							case ItemType.Literal:				
								break;	
							default:
								throw new InvalidTermLocationException(nextToken.position, nextToken.token);                            								
						}
						break;
					// A number that stopped after its decimal separator, as in "1.", or after the
					// sign of its exponent, as in "1e+", is incomplete.
					case ItemType.Dot:
						throw new InvalidNumberException(nextToken.position, nextToken.token);                            								
					case ItemType.SignExpNumberLiteral:
						throw new InvalidNumberException(nextToken.position, nextToken.token);                            								
					// Checks for errors due not ending of string, date or variable.
					case ItemType.OpeningString:
						throw new MissingSymbolException(StringIdentifier);						
					case ItemType.OpeningDateTime:
						throw new MissingSymbolException(DateIdentifier);	
					// A braced variable name whose closing brace never came.
					case ItemType.OpeningVariableBracket:
						throw new InvalidTermLocationException(nextToken.position, nextToken.token);                            								
				}

                // Any operator other than the plus, multiply and is-greater-than types throws
                // OperatorNotSupportedInTrialVersionException. The check runs when the operator is
                // previousToken, that is, just before it is emitted.
                if (previousToken.type == ItemType.Operator &&
                    (m_cOperators[previousToken.index].GetOperatorType() != OperatorType.plusOperator) &&
                    (m_cOperators[previousToken.index].GetOperatorType() != OperatorType.multiplyOperator) &&
                    (m_cOperators[previousToken.index].GetOperatorType() != OperatorType.isGreaterThanOperator))
                {
                    throw new OperatorNotSupportedInTrialVersionException(previousToken.position);
                }

                // A call to any of the listed date and time functions throws
                // FunctionNotSupportedInTrialVersionException once its name has been resolved to a
                // function.
                if (previousToken.type == ItemType.Function && (
                    m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.TodayFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.YearFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.MonthFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.DayFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.HourFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.MinuteFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.SecondFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.WeekDayFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.DateAddFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.DateDiffFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.DatePartFunction))
                    || m_cFunctions[previousToken.index].GetType().Equals(typeof(WELLATRO.Express.Pro.Functions.DateFunction))))
                {
                    throw new FunctionNotSupportedInTrialVersionException(previousToken.position);
                }
                // Check unknown variable list.
                if (bCollectUnknownVariables && previousToken.type == ItemType.Identifier)
                {
                    // Names are compared case-insensitively, so "Rate" and "rate" share one entry
                    // that gathers both positions. An unknown name is recorded here instead of
                    // being emitted to the output.
                    int foundIndex = -1;
                    for (int unkNameIndex = 0; unkNameIndex < unknownIdentifierList.Count; unkNameIndex++)
                    {
                        if (string.Compare(previousToken.token, unknownIdentifierList[unkNameIndex].Name, true) == 0)
                            foundIndex = unkNameIndex;
                    }

                    if (foundIndex != -1)
                        unknownIdentifierList[foundIndex].AddPosition(previousToken.position);
                    else
                        unknownIdentifierList.Add(new UnknownIdentifier(previousToken.token, previousToken.position));

                    // After an unknown name, another name is accepted only as a two-operand
                    // operator.
                    if (nextToken.type == ItemType.Identifier
                        && !IsOperator(nextToken.token, ref nextToken.index, ref nextToken.type, 2))
                        throw new InvalidTermLocationException(nextToken.position, nextToken.token);
                }
                    // Store indexes of defined variable.
                else if (previousToken.type == ItemType.OpeningSquareBracket)
                {
                    // The literal after "[" must be numeric. Its value, converted by
                    // Convert.ToInt32 (which rounds halves to even, so 2.5 gives 2), becomes the
                    // indexValue of the variable item at pavPos and is passed to that variable's
                    // AddIndex. A string or date index throws InvalidNumberException.
                    if (nextToken.itemValue.GetType().Equals(typeof(decimal)) || nextToken.itemValue.GetType().Equals(typeof(double)))
                    {
                        ItemInfo current = (ItemInfo)parsedExpression[pavPos];
                        current.indexValue = Convert.ToInt32(nextToken.itemValue);
                        parsedExpression[pavPos] = current;
                        m_cVariables[current.index].AddIndex(current.indexValue);
                    }
                    else
                        throw new InvalidNumberException(nextToken.position, nextToken.token);
                }
                else if (previousToken.type == ItemType.ClosingSquareBracket)
                    // Restore vriable indexing.
                    bVarConstIndexSupported = false;
                else
                {
                    // A variable whose indexing is IndexOnly must be followed by "["; the bare
                    // name alone throws IndexedVariableIsRequiredException.
                    if ((previousToken.type == ItemType.Variable && IsVariable(previousToken.token, VariableIndexing.IndexOnly))
                        && nextToken.type != ItemType.OpeningSquareBracket)
                        throw new IndexedVariableIsRequiredException(nextToken.position, nextToken.token);

                    // Count parenthesys
                    if (previousToken.type == ItemType.OpeningParen)
                    {
                        // The first real "(" takes the depth from 1 to 2, because the synthetic
                        // outer one already took it from 0 to 1.
                        if (nCountParenthesis == 1)
                            firstParenthesis = previousToken.position;
                        nCountParenthesis++;
                    }


                    // Opens a call record while the function is still previousToken. parentCount
                    // is the depth before its "(" is counted, stackIndex is the stack slot the
                    // function takes when the default branch below pushes it, and paramCount
                    // starts at one. paramPositionStart is the position of its "(", which is
                    // nextToken at this point.
                    if (previousToken.type == ItemType.Function)
                    {
                        Function.parentCount = nCountParenthesis;
                        Function.stackIndex = stack.Count;
                        Function.paramCount = 1;
                        Function.paramPositionStart = nextToken.position;
                        Function.paramPositionEnd = -1;
                        functionStack.Add(Function);
                    }

                    // A separator adds an argument to the innermost open call and moves the
                    // pending operators of the current argument to the output. A separator outside
                    // any call, such as in "1,2", throws.
                    if (previousToken.type == ItemType.Comma)
                    {
                        if (functionStack.Count > 0)
                        {
                            Function = (FunctionInfo)functionStack[functionStack.Count - 1];
                            Function.paramCount++;
                            functionStack[functionStack.Count - 1] = Function;
                        }
                        else
                            throw new UnexpectedSymbolException(previousToken.position, this.m_ListSeparator);
                        AddToPolsca(previousToken.type, parsedExpression, stack);
                    }

                    if (previousToken.type == ItemType.ClosingParen)
                    {
                        // Depth 1 means this ")" closes the synthetic outer parenthesis, so only
                        // EOF may follow it; "1)+2" throws here. Depth 0 means a ")" with nothing
                        // open.
                        if (nCountParenthesis == 1 && nextToken.type != ItemType.EOF)
                            throw new UnbalancedParenthesesException(previousToken.position);

                        if (nCountParenthesis == 0)
                            throw new UnbalancedParenthesesException(previousToken.position);

                        // The depth is lowered before the call check, so that it can be compared
                        // with the depth recorded for the function.
                        nCountParenthesis--;

                        if (functionStack.Count > 0)
                        {
                            Function = (FunctionInfo)functionStack[functionStack.Count - 1];
                            // The call closes when the depth after this ")" equals the depth
                            // recorded when the function was seen. For "max(1,2)", max records 1,
                            // its "(" raises the depth to 2, two arguments are counted, and this
                            // ")" brings the depth back to 1, so the function item on the stack
                            // gets paramCount 2.
                            if (Function.parentCount == nCountParenthesis)
                            {
                                Function.paramPositionEnd = previousToken.position;
                                Item = (ItemInfo)stack[Function.stackIndex];
                                Item.paramPositionStart = Function.paramPositionStart;
                                Item.paramPositionEnd = Function.paramPositionEnd;
                                if (bUnnecessaryParenthesis)
                                {
                                    Item.paramCount = 0;
                                    bUnnecessaryParenthesis = false;
                                }
                                else
                                    Item.paramCount = Function.paramCount;

                                // A function that does not accept this many arguments throws,
                                // reporting its name and the count.
                                if (Item.type == ItemType.Function && !Item.GetFunction().MultArgsSupported(Item.paramCount))
                                {
                                    throw new WrongArgumentsNumberException(Item.position, Item.GetFunction().Name.ToString(), Item.paramCount);
                                }

                                // The updated item is written back into its stack slot before the
                                // call record is dropped.
                                stack[Function.stackIndex] = Item;

                                // The innermost call record is removed once its call closes, so
                                // nested calls close in the reverse order of opening.
                                functionStack.RemoveAt(functionStack.Count - 1);
                            }
                        }
                        // Pops operators down to the matching "(" and drops that marker, leaving a
                        // function that precedes it on the stack.
                        AddToPolsca(ItemType.ClosingParen, parsedExpression, stack);
                    }
                    else
                    {
                        switch (previousToken.type)
                        {
                            // A "(" is pushed as a marker at which popping stops.
                            case ItemType.OpeningParen:
                                AddToPolsca(previousToken.type, parsedExpression, stack);
                                break;
                            case ItemType.Literal:
                                // The index literal before "]" has already been stored on the
                                // variable item, so it is not emitted.
                                if (nextToken.type != ItemType.ClosingSquareBracket)
                                    AddToPolsca(previousToken.type, previousToken.itemValue, previousToken.position, parsedExpression);
                                break;
                            case ItemType.Variable:
                                // Indexed variables go through the overload that returns the
                                // output position, which is kept in pavPos for the index that
                                // follows. IndexOnly variables always enter index mode;
                                // IndexAndVariable ones enter it only when "[" comes next.
                                if (IsVariable(previousToken.token, VariableIndexing.IndexOnly) || IsVariable(previousToken.token, VariableIndexing.IndexAndVariable))
                                {
                                    pavPos = AddToPolsca(previousToken.type, previousToken.index, previousToken.position, parsedExpression);

                                    if (m_cVariables[previousToken.index].Indexing == VariableIndexing.IndexOnly
                                        || (nextToken.type == ItemType.OpeningSquareBracket && m_cVariables[previousToken.index].Indexing == VariableIndexing.IndexAndVariable))
                                        bVarConstIndexSupported = true;
                                }
                                else
                                    AddToPolsca(previousToken.type, previousToken.index,
                                        previousToken.position, parsedExpression, stack);

                                break;
                            default:
                                // Constants, plain variables and functions go to the output or the
                                // stack, and operators are placed according to their priority.
                                AddToPolsca(previousToken.type, previousToken.index, previousToken.position, parsedExpression, stack);
                                break;
                        }
                    }
                }
            }
			while(nextToken.type != ItemType.EOF);
			// Parentheses still open at EOF are reported at the position of the first real "(".
			if(nCountParenthesis > 0)
                throw new UnbalancedParenthesesException(firstParenthesis);
							
			if (bSquareBracketParenthesis)
                throw new UnbalancedSquareBracketsException(nSquareBracketParenthesis);
				
			// When collecting, unknown names are reported by throwing UnknownVariablesException
			// with the whole list, so no tree is returned in that case.
			if (unknownIdentifierList.Count > 0)
			{
                if (bCollectUnknownVariables)
					throw new UnknownVariablesException(unknownIdentifierList);
			}

			// Whatever remains on the stack is moved to the output from the top down.
			if(stack.Count > 0)
			{
				do
				{
					Item = (ItemInfo)stack[stack.Count - 1];
						parsedExpression.Add(Item);
						stack.Remove(Item);
				}while(stack.Count > 0);																	
			}
             
            // The tree gets the shared cache. Variable item indexes were taken from the variables
            // collection, and they refer to the same variables among the cache's copies.
            ExpressionTree expressionTree = new ExpressionTree(m_cVariablesCache, parsedExpression);

            int iPosition, iArgument;
            // Validation reports the position and the zero-based argument index of the first
            // argument whose type does not fit.
            if (!expressionTree.Validate(out iPosition, out iArgument))
            {
                // The reported argument index is increased by one, so it reads as one-based.
                throw new InvalidArgumentTypeException(iPosition, iArgument + 1);
            }

            // Regrouping runs after validation and replaces the tree's formula list in place
            // through the ref argument.
            CollapseFunction(ref expressionTree.m_aPolscaFormula);            
            
            return expressionTree;
        }

        /// <summary>
        /// Makes a copy of VariablesCollection and stores it as the variables cache.
        /// This way the variables values can be changed independently from the parsed expressions.
        /// </summary>
        private void RecreateVariablesCache()
        {
            // Clones are added in collection order, so an item index found in m_cVariables points
            // to the matching clone in the cache.
            ArrayList listV = new ArrayList(m_cVariables.Count);
            for(int i = 0; i < m_cVariables.Count;i++)
                listV.Add(m_cVariables[i].Clone());
            m_cVariablesCache = new ExpressionVariablesCollection(listV);
        }

        /// <summary>
        /// Sets variables cache to null if nesessary because variables are changed.
        /// </summary>
        private void DeleteVariablesCache()
        {
            // Trees already returned keep their own cache; only the next Parse builds a new one.
            m_cVariablesCache = null;
        }
        #endregion
        #region Helper methods
        /// <summary>
        /// Determines whether the character is an indentifier character.
        /// </summary>
        /// <param name="cSymbol">Character</param>
        /// <returns>Returns true if only if the character is letter or underscore or digit.</returns>
        private bool IsIdentifierCharacter(char cSymbol)
        {
            return (IsLetter(cSymbol) || char.IsDigit(cSymbol));
        }

        /// <summary>
        /// Determines whether the character is a letter.
        /// </summary>
        /// <param name="cSymbol">Character</param>
        /// <returns>Returns true if only if the character is letter or underscore.</returns>
        private bool IsLetter(char cSymbol)
        {
            // char.IsLetter accepts any Unicode letter, so names written in other scripts are
            // valid identifiers. The underscore is added explicitly.
            if (char.IsLetter(cSymbol) || cSymbol == '_')
                return true;
            else
                return false;
        }

        /// <summary>
        /// Determines whether the character is an escape character like '\n'.
        /// </summary>
        /// <param name="cSymbol">Character</param>
        /// <returns>Returns true if only if the character is an escape character like '\n'.</returns>
        private bool IsEscapeCharacter(char cSymbol)
        {
            // These five control characters act as blanks between tokens, are dropped inside
            // braces and are rejected inside strings.
            bool bln = false;
            switch(cSymbol)
            {
                case '\t':
                case '\n':
                case '\v':
                case '\f':
                case '\r':
                    bln = true;
                    break;
            }
            return bln;
        }

        /// <summary>
        /// Determines whether the character is an predefined operator character.
        /// </summary>
        /// <param name="cSymbol">Character</param>
        /// <returns>Returns true if only if the character is an predefined operator.</returns>
        private bool IsOperator(char cSymbol)
        {
            // Characters that may start an operator token. GetNextToken then tries to extend some
            // of them into two-character operators.
            bool bln = false;
            switch(cSymbol)
            {
                case '!':
                case '~':
                case '^':
                case '|':
                case '>':
                case '<':
                case '=':
                case '&':
                case '/':
                case '*':
                case '-':
                case '+':
                case '%':
                    bln = true;
                    break;                      
            }
            return bln;
        }

        /// <summary>
        /// Determines whether the string is an declared in parser variable.
        /// </summary>
        /// <param name="sItem">String</param>
        /// <returns>Returns true if only if the string is an declared in parser variable.</returns>
        private bool IsVariable(string sItem, ref int nIndex, ref ItemType nItemType)
        {
            // Variables are searched before constants, so if both held the same name the variable
            // would win. On a miss, nItemType is left as it was.
            nIndex = m_cVariables.Search(sItem);
            if (nIndex > -1)
            {
                nItemType = ItemType.Variable;
                return true;
            }
            nIndex = m_cConstants.Search(sItem);
            if (nIndex > -1)
            {
                nItemType = ItemType.Constant;
                return true;
            }
            return false;
        }

        /// <summary>
        /// True only for a registered variable whose indexing mode equals oTI exactly.
        /// </summary>
        private bool IsVariable(string sItem, VariableIndexing oTI)
        {
            int index = m_cVariables.Search(sItem);
            if (index > -1
                && m_cVariables[index].Indexing == oTI)
                return true;
            return false;
        }

        private Variable GetVariable(string sItem)
        {
            int index = m_cVariables.Search(sItem);
            if (index > -1)
                return m_cVariables[index];
            return null;
        }

        /// <summary>
        /// Determines whether the sequence of digits is valid number or not.
        /// </summary>
        /// <param name="token">Collected token information.</param>
        /// <returns>Returns true if only if the sequence of digits is valid number.</returns>
        private bool IsNumber(ref ItemInfo token)
        {
            // NumberStyles.Float allows surrounding white space, a leading sign, a decimal
            // separator and an exponent, but no group separators; m_oNFI supplies the decimal
            // separator. With Decimal storage, "1e+30" fails because it exceeds the decimal range,
            // and GetNextToken then throws InvalidNumberException.
            double x;
            decimal y;
            bool bln = false;
            if (m_oStorageType == StorageType.Decimal)
            {
                bln = decimal.TryParse(token.token, System.Globalization.NumberStyles.Float, m_oNFI, out y);
                token.itemValue = y;
            }
            else
            {
                // On failure TryParse leaves zero in the out value and that zero is stored, but
                // the false result makes GetNextToken throw.
                bln = Double.TryParse(token.token, System.Globalization.NumberStyles.Float, m_oNFI, out x);
                token.itemValue = x;
            }
            return bln;
        }

        /// <summary>
        /// Determines whether the substring is valid date or not.
        /// </summary>
        /// <param name="token">Collected token information.</param>
        /// <returns>Returns true if only if the substring is valid date.</returns>
        private bool IsDate(ref ItemInfo token)
        {
            bool bln = true;
            DateTime dt;
            // On failure DateTime.MinValue is stored, but the false result makes GetNextToken
            // throw InvalidDateException.
            bln = DateTime.TryParse(token.token, m_oNFI, System.Globalization.DateTimeStyles.None, out dt);
            token.itemValue = dt;                
            return bln;
        }

        /// <summary>
        /// Determines whether the string is an declared in parser function.
        /// </summary>
        /// <param name="sItem">String</param>
        /// <returns>Returns true if only if the string is an declared in parser function.</returns>
        private bool IsFunction(string sItem, ref int nIndex, ref ItemType nItemType)
        {
            // A match sets the index and the Function type; a miss leaves nItemType unchanged.
            nIndex = m_cFunctions.Search(sItem);
            if (nIndex > -1)
            {
                nItemType = ItemType.Function;
                return true;
            }
            else
            {
                return false;
            }    
        }

        /// <summary>
        /// Determines whether the string is an declared in parser operator.
        /// </summary>
        /// <param name="sToken">String</param>
        /// <returns>Returns true if only if the string is an declared in parser operator.</returns>
        private bool IsOperator(string sToken, ref int nIndex, ref ItemType nItemType, int iOperandsSupported)
        {            
            // Matches the name case-insensitively and requires the operand count to equal
            // iOperandsSupported exactly: 1 for prefix position, 2 for infix. The first match in
            // collection order wins, and on a miss neither ref argument changes.
            for(int i = 0; i < m_cOperators.Count;i++)                            
            {                                
                if(string.Compare(sToken, m_cOperators[i].Name, true) == 0 && iOperandsSupported == m_cOperators[i].OperandsSupported)                    
                {
                    nIndex = i;
                    nItemType = ItemType.Operator;
                    return true;
                }
            }
            return false;                            
        }

        /// <summary>
        /// Determines whether there can be a sign operator 'plus' or 'minus' after the last token.
        /// </summary>
        /// <param name="nPos">String expression position.</param>
        /// <param name="lastItem">Last token type.</param>
        /// <returns>Returns true if only if the last token is an opening parenthesis, a comma or an operator.</returns>
        private bool IsSignModifier(int nPos, ItemType lastItem)
        {
            switch(lastItem)
            {
                case ItemType.OpeningParen:
                case ItemType.Comma:
                case ItemType.Operator:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Determines whether the new variable/function/operator name already exists in parser.
        /// </summary>
        /// <param name="sNewName">New name.</param>
        private void CheckName(string sNewName)
        {					
            // A name already used by a variable, function or constant, or one that matches an
            // operator name regardless of case, throws DuplicateIdentifierException. Otherwise the
            // method returns normally.
            bool bln = true;
            if (m_cVariables.Search(sNewName) > -1)
            {
                bln = false;
            }
            else if(m_cFunctions.Search(sNewName) > -1)
            {
                bln = false;	
            }
            else if(m_cConstants.Search(sNewName) > -1)
            {
                bln = false;	
            }
            else
            {					
                for(int i =0;i < m_cOperators.Count;i++)
                {
                    if(string.Compare(sNewName, m_cOperators[i].Name, true) == 0)
                    {
                        bln = false;
                        break;
                    }
                }
            }
            if (!bln)
                throw new DuplicateIdentifierException();
        }

        #endregion
        #region Expression parsing
        /// <summary>
        /// Adds to output queue a token that is a literal.
        /// </summary>
        private void AddToPolsca(ItemType nItemType, object oValue, int nPosition, ArrayList aPolscaFormula)
        {

            // Literals go straight to the output; any other item type passed to this overload adds
            // nothing.
            ItemInfo token = new ItemInfo();					                       
            switch(nItemType)
            {
                case ItemType.Literal:
                    token.type = nItemType;
                    token.itemValue = oValue;
                    token.indexValue = 0;
                    token.position = nPosition;
                    aPolscaFormula.Add(token);				
                    break;				
            }			
        }


        /// <summary>
        /// Adds current expression token to output queue.
        /// </summary>
        /// <remarks>
        /// <para> If token is constant or variable adds it to the output queue.</para>
        /// <para> If token is function adds it to the stack.</para>
        /// <para>If token is operator compares it priority with operators in the stack and fall it on its place.</para>
        /// </remarks>		
        private void AddToPolsca(ItemType nItemType, int nIndex, int nPosition, 
             ArrayList aPolscaFormula, ArrayList aStack)
        {
            ItemInfo token = new ItemInfo();
            ItemInfo nextItem = new ItemInfo();						
            bool bln;			
            switch(nItemType)
            {
                // A constant item carries the constant object itself, with index -1.
                case ItemType.Constant:
                    token.type = nItemType;				
                    token.index = -1;
                    token.position = nPosition;
                    token.itemValue = m_cConstants[nIndex];
                    aPolscaFormula.Add(token);
                    break;
                // A variable item keeps only its index, which the tree resolves against the
                // variables cache.
                case ItemType.Variable:
                    token.type = nItemType;
                    token.index = nIndex;
                    token.position = nPosition;
                    aPolscaFormula.Add(token);
                    break;
                // A function waits on the stack until popping moves it to the output after its
                // arguments, so "f(x)+1" becomes x f 1 +.
                case ItemType.Function:
                    token.type = nItemType;
                    token.index = -1;
                    token.position = nPosition;
                    token.itemValue = m_cFunctions[nIndex];
                    aStack.Add(token);
                    break;
                case ItemType.Operator:
                    // Only two-operand operators pop. Functions, and operators whose priority is
                    // greater than or equal to the new one, move to the output; popping stops at a
                    // "(" marker or an empty stack. Because equal priority pops, "a+b+c" gives a b
                    // + c +, while a lower-ranked operator stays below a higher-ranked new one.
                    // One-operand operators are pushed without popping.
                    if (m_cOperators[nIndex].OperandsSupported > 1)
                    {
                        bln = false;
                        do
                        {
                            if (aStack.Count == 0)
                            {
                                bln = true;
                            }
                            else
                            {
                                nextItem = (ItemInfo)aStack[aStack.Count - 1];
                                switch(nextItem.type)
                                {
                                    case ItemType.Function:
                                        aPolscaFormula.Add(nextItem);
                                        aStack.RemoveAt(aStack.Count - 1);
                                        break;
                                    case ItemType.Operator:
                                        if (m_cOperators.GetPriority(nextItem.GetOperator().GetType()) >= m_cOperators.GetPriority(m_cOperators[nIndex].GetType()))
                                        {
                                            aPolscaFormula.Add(nextItem);
                                            aStack.RemoveAt(aStack.Count - 1);
                                        }
                                        else
                                        {
                                            bln = true;
                                        }
                                        break;
                                    default:
                                        bln = true;
                                        break;
                                }
                            }
                        }
                        while(!bln);
                    }
                    // The operator object itself goes in itemValue, so the index is not needed.
                    token.type = nItemType;					
                    token.index = -1;
                    token.position = nPosition;
                    token.itemValue = m_cOperators[nIndex];
                    aStack.Add(token);
                    break;
            }			
        }

        /// <summary>
        /// This signature version is designated for variables that support indexing.
        /// </summary>
        /// <param name="nItemType"></param>
        /// <param name="nIndex"></param>
        /// <param name="nPosition"></param>
        /// <param name="aPolscaFormula"></param>
        /// <returns>Returns the variable expression item index in list.</returns>
        private int AddToPolsca(ItemType nItemType, int nIndex, int nPosition,
             ArrayList aPolscaFormula)
        {
            // Returns the output position from ArrayList.Add, or 0 for any item type other than
            // Variable.
            ItemInfo token = new ItemInfo();
            int index = 0;
            switch(nItemType)
            {
                case ItemType.Variable:
                    token.type = nItemType;
                    token.index = nIndex;
                    token.position = nPosition;
                    index = aPolscaFormula.Add(token);
                    break;
            }

            return index;
        }
        /// <summary>
        /// Adds current expression token to output queue.
        /// </summary>
        /// <remarks>
        /// <para>If token is comma then pops all operators to output queue 
        /// until reaches the '(' and keeps '(' ate the stack.</para>
        /// <para>If token is open parenthesis puts it in the stack.</para>
        /// <para>If token is close parenthesis pops all operators to output queue until reaches the '(' in the stack.</para>
        /// </remarks>
        private void AddToPolsca(ItemType nItemType, ArrayList aPolscaFormula, ArrayList aStack)
        {
            ItemInfo token = new ItemInfo();
            ItemInfo nextItem = new ItemInfo();
            switch(nItemType)
            {
                case ItemType.OpeningParen:
                    token.type = ItemType.OpeningParen;
                    aStack.Add(token);
                    break;
                case ItemType.ClosingParen:
                    nextItem = (ItemInfo)aStack[aStack.Count - 1];
                    if (aStack.Count > 0 && nextItem.type != ItemType.OpeningParen)
                    {
                        do
                        {
                            aPolscaFormula.Add(nextItem);
                            aStack.RemoveAt(aStack.Count - 1);
                            nextItem = (ItemInfo)aStack[aStack.Count - 1];
                        }
                        while (nextItem.type != ItemType.OpeningParen);
                    }
                    // The matching "(" marker is removed after the pops.
                    aStack.RemoveAt(aStack.Count - 1);
                    break;
                // For "f(a+b,c)", the separator moves the pending "+" out, so the output reads a b
                // + before c.
                case ItemType.Comma:
                    nextItem = (ItemInfo)aStack[aStack.Count - 1];
                    if (aStack.Count > 0 && nextItem.type != ItemType.OpeningParen)
                    {
                        do
                        {
                            aPolscaFormula.Add(nextItem);
                            aStack.RemoveAt(aStack.Count - 1);
                            nextItem = (ItemInfo)aStack[aStack.Count - 1];
                        } while (nextItem.type != ItemType.OpeningParen);
                    }
                    break;
                // Brackets never reach the stack; Parse handles their effect.
                case ItemType.OpeningSquareBracket:
                case ItemType.ClosingSquareBracket:
                    break;
            }
        }

        /// <summary>
        /// Rewrites the postfix list so that each argument of a short-circuit function or operator
        /// becomes one item. It walks from the last item backwards and keeps a list of levels with
        /// the innermost first. Each item is inserted at the front of the innermost level, so a
        /// level holds its items in their original order. A short-circuit item opens a new level
        /// for its operands, CollapseSubtree closes an operand once its count reaches zero, and a
        /// non-empty outer level finally replaces the caller's list.
        /// </summary>
        private void CollapseFunction(ref ArrayList aPolscaFormula)
        {
            IList<ItemStack> aCurrent = new List<ItemStack>();
            // The outermost level collects the rewritten formula.
            aCurrent.Add(new ItemStack());

            ItemInfo itNext;

            for (int ic = (aPolscaFormula.Count - 1); ic >= 0; ic -- )
            {
                itNext = (ItemInfo)aPolscaFormula[ic];

                // Add next token to current stack level.
                aCurrent[0].expr.Insert(0, itNext);

                // OperandIndex counts the items the current operand still needs. A value fills one
                // slot, and an item taking n operands needs n - 1 more, so a two-operand "+" adds
                // one. A null count is not tracked.
                switch (itNext.type)
                {
                    case ItemType.Literal:
                    case ItemType.Constant:
                    case ItemType.Variable:
                        // Decrement operand count at this stack level.                            
                        if (aCurrent[0].OperandIndex != null)
                            aCurrent[0].OperandIndex = aCurrent[0].OperandIndex - 1;
                        break;
                    case ItemType.Function:
                        // A short-circuit function stays in the current level and opens a new
                        // level for its paramCount arguments. Any other function takes one slot
                        // but needs paramCount items, so max(x,y,z) adds 2 to the count.
                        if (itNext.GetFunction().IsShortCircuitSupported)
                        {
                            // Move current expression to previous stack
                            aCurrent[0].expr[0] = itNext;

                            // Add new stack to list.
                            aCurrent.Insert(0, new ItemStack(itNext.paramCount));
                        }
                        else
                        {
                            // Add param count to current stack level.
                            if (aCurrent[0].OperandIndex != null)
                                aCurrent[0].OperandIndex = aCurrent[0].OperandIndex + itNext.paramCount - 1;
                        }
                        break;
                    // A short-circuit operator opens a new level for its two operands. Any other
                    // operator adds its operand count minus one, so a one-operand operator leaves
                    // the count unchanged.
                    case ItemType.Operator:
                        // If operator is a short circuit operator change the way we handle it.
                        if (itNext.GetOperator().IsShortCircuitSupported)
                        {
                            // Move current expression to previous stack
                            aCurrent[0].expr[0] = itNext;

                            // Add new stack to list.
                            aCurrent.Insert(0, new ItemStack(2));
                        }
                        else
                        {
                        // Add operand count to current operand level.
                        if (aCurrent[0].OperandIndex != null)
                            aCurrent[0].OperandIndex = aCurrent[0].OperandIndex + itNext.GetOperator().OperandsSupported - 1;
                    }
                    break;
                }

                // Collapse current expression.
                CollapseSubtree(aCurrent);
            }

            // If the first stack level holds an expression, assign it as our expression.
            if (aCurrent[0].expr.Count > 0)
                aPolscaFormula = aCurrent[0].expr;
        }

        // Converts single sub tree to a single item in the language.
        // Collapsing previous list level to one of its items.
        // Example: f(x,y,z) = f(expr,expr,expr)
        // In list f..(
        //          expr.. is added
        //          if expr is a leasf expression exprn..x else exprn..expr
        //          , causes another list to be added
        //          ...which can be collapsed to expr
        private void CollapseSubtree(IList<ItemStack> aSubtree)
        {
            // A level whose count has not reached zero stays open, and nothing is collapsed.
            ItemInfo item;
            if (aSubtree[0].OperandIndex == 0)
            {
                item = new ItemInfo();
                // When to collapse an expression to an expression item or an atom.
                if (aSubtree[0].expr.Count > 1)
                {
                    // Several items, or a lone function, become one Expression item whose value is
                    // the item list.
                    item.token = "Expression";
                    item.type = ItemType.Expression;
                    item.itemValue = aSubtree[0].expr;
                }
                else if (aSubtree[0].expr.Count == 1
                    && ((ItemInfo)aSubtree[0].expr[0]).type == ItemType.Function)
                {
                    item.token = "Expression";
                    item.type = ItemType.Expression;
                    item.itemValue = aSubtree[0].expr;
                }
                else
                {
                    // A single literal, constant or variable is kept as it is.
                    item = (ItemInfo)aSubtree[0].expr[0];
                }

                // The finished operand goes to the front of the parent level, before the
                // short-circuit item that owns it.
                aSubtree[1].expr.Insert(0, item);
                
                // ParamIndex 1 means this was the last operand. The level is removed and the
                // parent is checked in turn, which closes nested short-circuit groups such as the
                // inner pair in "a && (b && c)".
                if (aSubtree[0].ParamIndex == 1)
                {
                    aSubtree.RemoveAt(0);
                    
                    if(aSubtree[0].ParamIndex != null)
                        aSubtree[0].OperandIndex = aSubtree[0].OperandIndex - 1;
                    CollapseSubtree(aSubtree);
                }
                else
                {
                    // More operands remain, so the level is cleared for the next one, which needs
                    // one slot, and ParamIndex is lowered by one.
                    aSubtree[0].expr = new ArrayList();
                    aSubtree[0].OperandIndex = 1;
                    aSubtree[0].ParamIndex = aSubtree[0].ParamIndex - 1;
                }
            }
        }
        #endregion
    }
}
