/*
 * Checks parsing end to end: operator priority, variables read by position, name, alias or braces,
 * indexed variables, the position and token on each parse error, collected unknown names, refused
 * duplicates, and parsers built with their own collections, separators or decimal storage.
 * Evaluate with an array takes one value per declared variable, in the order the variables were
 * added.
 */
using System;
using System.Collections;
using WELLATRO.Express.Pro;
using WELLATRO.Express.Pro.Exceptions;
using WELLATRO.Express.Pro.Functions;
using WELLATRO.Express.Pro.Operators;
using Xunit;

namespace WELLATROExpressPro.Tests
{
    public class ParserTests
    {
        private static object Evaluate(string text)
        {
            return new Parser().Parse(text).Evaluate(new object[0]);
        }

        [Theory]
        [InlineData("1+2*3", 7.0)]
        [InlineData("(1+2)*3", 9.0)]
        [InlineData("2>1", true)]
        [InlineData("\"a\"+\"b\"", "ab")]
        public void EvaluatesByPriorityAndParentheses(string text, object expected)
        {
            Assert.Equal(expected, Evaluate(text));
        }

        [Fact]
        public void ReadsVariablesByPositionNameAliasAndThroughUsedVariables()
        {
            Parser parser = new Parser();
            parser.Variables.Add(new Variable("d", typeof(DateTime)));
            parser.Variables.Add(new Variable("my var", typeof(double)));
            parser.Variables.Add(new Variable("n", typeof(double)));
            // Index 2 is n, so the alias count reads n.
            parser.Variables[2].Aliases.Add("count");

            ExpressionTree tree = parser.Parse("d>#2020-01-01#");
            // The array holds values for d, my var and n in declaration order, even though only d
            // is used.
            Assert.Equal(true, tree.Evaluate(new object[] { new DateTime(2021, 1, 1), 0.0, 0.0 }));
            Assert.Equal(false, tree.Evaluate(new object[] { new DateTime(2019, 1, 1), 0.0, 0.0 }));

            // Braces let a name contain a space. With n = 4 and my var = 2.0 the result is 4*2+4 =
            // 12, and the int 4 is accepted for the double n.
            tree = parser.Parse("count*{my var}+count");
            Assert.Equal(12.0, tree.Evaluate(new object[] { DateTime.Now, 2.0, 4 }));
            // Holds only the variables used, each once, in first-met order: n before my var, with
            // d left out.
            VariableValuesCollection used = tree.GetUsedVariables();
            Assert.Equal(2, used.Count);
            Assert.Equal("n", used[0].Name);
            Assert.Equal("my var", used[1].Name);
            used[0].Value = 1;
            used[1].Value = 5.0;
            // With these values, 1*5+1 = 6.
            Assert.Equal(6.0, tree.Evaluate(used));

            used[0].Value = "none";
            // A string for a numeric variable fails at evaluation, not when it is assigned.
            Assert.Throws<EvaluateException>(() => tree.Evaluate(used));
        }

        [Fact]
        public void IndexOnlyVariableIsReadByItsIndexAndRequiresOne()
        {
            Parser parser = new Parser();
            Variable x = new Variable("x", typeof(double));
            x.Indexing = VariableIndexing.IndexOnly;
            parser.Variables.Add(x);

            // Indexes count from 0, so x[1] is 20, and 20*2 is 40.
            Assert.Equal(40.0, parser.Parse("x[1]*2").Evaluate(new object[] { new[] { 10, 20 } }));
            Assert.Throws<IndexedVariableIsRequiredException>(() => parser.Parse("x*2"));
        }

        [Theory]
        [InlineData("", typeof(EmptyExpressionException), -1)]
        [InlineData("1 $ 2", typeof(UnexpectedSymbolException), 2)]
        [InlineData("(1+2", typeof(UnbalancedParenthesesException), 0)]
        [InlineData("y+1", typeof(UnknownVariableException), 0)]
        [InlineData("foo(1)", typeof(UnknownFunctionException), 0)]
        [InlineData("1+Sqrt(True)", typeof(InvalidArgumentTypeException), 7)]
        [InlineData("5-2", typeof(OperatorNotSupportedInTrialVersionException), 1)]
        public void ParseErrorsCarryTheirPosition(string text, Type expected, int position)
        {
            // Positions count from 0: -1 for an empty text, 2 for the $, 0 for the unclosed paren,
            // and 7 for True as Sqrt's argument.
            ParseException ex = (ParseException)Assert.Throws(expected, () => new Parser().Parse(text));
            Assert.Equal(position, ex.InvalidCharacterPosition);
            Assert.NotNull(ex.InvalidToken);
        }

        [Fact]
        public void ErrorsNameTheirTokenAndUnknownNames()
        {
            Parser parser = new Parser();
            parser.Variables.Add(new Variable("x1", typeof(double)));

            Assert.Equal("y", Assert.Throws<UnknownVariableException>(() => parser.Parse("y+1")).InvalidToken);

            // Passing true collects every unknown name instead of stopping at the first; a appears
            // once, with both positions 0 and 5.
            UnknownIdentifiers unknown = Assert.Throws<UnknownVariablesException>(() => parser.Parse("a+x1+a", true)).UnknownVariables;
            Assert.Equal(1, unknown.Count);
            Assert.Equal("a", unknown[0].Name);
            Assert.Equal(new object[] { 0, 5 }, unknown[0].Position.ToArray());

            // Names are matched ignoring case, and also against function names; the refused adds
            // leave one variable.
            Assert.Throws<DuplicateIdentifierException>(() => parser.Variables.Add(new Variable("X1", typeof(double))));
            Assert.Throws<DuplicateIdentifierException>(() => parser.Variables.Add(new Variable("Sqrt", typeof(double))));
            Assert.Equal(1, parser.Variables.Count);
        }

        [Fact]
        public void ParsesWithGivenCollectionsSeparatorsAndStorageType()
        {
            FunctionsCollection functions = new FunctionsCollection();
            functions.Add(new SumFunction());
            // This parser knows only Sum and plus.
            Parser parser = new Parser(functions, new ConstantsCollection(), new OperatorsCollection(new ArrayList { new PlusOperator() }));
            Assert.Equal(6.0, parser.Parse("Sum(1,2)+3").Evaluate(new object[0]));
            Assert.Throws<UnknownFunctionException>(() => parser.Parse("Max(1,2)"));

            parser = new Parser();
            parser.SeparatorType = Parser.SeparatorTypes.CommaAndSemicolon;
            // Here the comma is read as a decimal point and the semicolon separates arguments, so
            // the call is Max(1.5, 2), which is 2.
            Assert.Equal(2.0, parser.Parse("Max(1,5;2)").Evaluate(new object[0]));

            parser = new Parser();
            parser.StorageType = StorageType.Decimal;
            // Decimal storage makes 0.1+0.2 exactly 0.3m.
            Assert.Equal(0.3m, parser.Parse("0.1+0.2").Evaluate(new object[0]));
        }
    }
}
