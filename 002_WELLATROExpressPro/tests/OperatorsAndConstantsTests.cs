/*
 * Checks which operators and constants the default parser accepts. Plus, multiply, greater-than
 * and the constants evaluate, while the other operators are refused at parse time with the
 * position of their token. The refused operator classes are then run directly to show they still
 * compute. The short-circuit checks pass a throwing delegate that must never be invoked.
 */
using System;
using WELLATRO.Express.Pro;
using WELLATRO.Express.Pro.Constants;
using WELLATRO.Express.Pro.Exceptions;
using WELLATRO.Express.Pro.Operators;
using Xunit;

namespace WELLATROExpressPro.Tests
{
    public class OperatorsAndConstantsTests
    {
        private static object Run(string text)
        {
            return new Parser().Parse(text).Evaluate(new object[0]);
        }

        [Theory]
        [InlineData("2+3*4", 14.0)]
        [InlineData("2*3+4", 10.0)]
        [InlineData("3>2", true)]
        [InlineData("\"b\">\"a\"", true)]
        [InlineData("\"n\"+1", "n1")]
        [InlineData("Pi*2", 2 * Math.PI)]
        [InlineData("True", true)]
        [InlineData("Null", null)]
        [InlineData("MathRounding", MidpointRounding.AwayFromZero)]
        public void TrialOperatorsAndConstantsEvaluate(string text, object expected)
        {
            // The rows show * binding tighter than + (2+3*4 is 14), strings compared with strings,
            // and + joining a string and a number into n1.
            Assert.Equal(expected, Run(text));
        }

        [Theory]
        [InlineData("5-2", 1)]
        [InlineData("-5", 0)]
        [InlineData("+5", 0)]
        [InlineData("6/3", 1)]
        [InlineData("6%4", 1)]
        [InlineData("2^3", 1)]
        [InlineData("2<3", 1)]
        [InlineData("2<=3", 1)]
        [InlineData("2>=3", 1)]
        [InlineData("2==3", 1)]
        [InlineData("2=3", 1)]
        [InlineData("2!=3", 1)]
        [InlineData("2<>3", 1)]
        [InlineData("6&3", 1)]
        [InlineData("6|3", 1)]
        [InlineData("6!&3", 1)]
        [InlineData("2 Xor 3", 2)]
        [InlineData("True&&False", 4)]
        [InlineData("True And False", 5)]
        [InlineData("True||False", 4)]
        [InlineData("True Or False", 5)]
        [InlineData("!True", 0)]
        [InlineData("Not True", 0)]
        [InlineData("~5", 0)]
        public void OtherOperatorsAreRefusedInTrial(string text, int position)
        {
            // Positions count from 0 at the operator token: a leading sign in -5 or ~5 gives 0, 2
            // Xor 3 gives 2, and True And False gives 5.
            var ex = Assert.Throws<OperatorNotSupportedInTrialVersionException>(() => new Parser().Parse(text));
            Assert.Equal(position, ex.InvalidCharacterPosition);
        }

        [Fact]
        public void WrongOperandTypeAndDuplicateNamesAreRefused()
        {
            // Multiply rejects a string operand while parsing.
            Assert.Throws<InvalidArgumentTypeException>(() => new Parser().Parse("\"a\"*2"));
            Parser parser = new Parser();
            // The default parser already holds Pi and Plus, so adding either again is refused.
            Assert.Throws<DuplicateIdentifierException>(() => parser.Constants.Add(new PiConstant()));
            Assert.Throws<DuplicateIdentifierException>(() => parser.Operators.Add(new PlusOperator()));
        }

        [Fact]
        public void RefusedOperatorsStillCompute()
        {
            Assert.Equal(3.0, new MinusOperator().Evaluate(new object[] { 5.0, 2.0 }));
            Assert.Equal(true, new IsEqualToOperator().Evaluate(new object[] { 2, 2.0m }));
            // 6 & 3 is binary 110 & 011 = 010, which is 2, returned as long. The line above shows
            // equality holding across int and decimal.
            Assert.Equal(2L, new BitwiseAndOperator().Evaluate(new object[] { 6, 3 }));
            Assert.Equal(-4m, new MinusModifier().Evaluate(new object[] { 4m }));

            AndOperator and = new AndOperator();
            // The first operand decides each result, so the throwing second delegate is never
            // called. Or short-circuits here without setting the flag.
            and.IsShortCircuitSupported = true;
            Func<object> fails = () => { throw new InvalidOperationException(); };
            Assert.Equal(false, and.EvaluateShortCircuit(new Func<object>[] { () => false, fails }));
            Assert.Equal(true, new OrOperator().EvaluateShortCircuit(new Func<object>[] { () => true, fails }));
        }
    }
}
