/*
 * Checks the built-in functions by parsing and evaluating expressions and comparing each result
 * with a known value. Date functions are refused at parse time, so those tests read the position
 * stored on the exception. Wrong argument types are also refused at parse time, and those tests
 * read the argument index. The date functions are then called directly on their classes, which
 * skips the parser's refusal and checks what they compute.
 */
using System;
using System.Globalization;
using Microsoft.VisualBasic;
using WELLATRO.Express.Pro;
using WELLATRO.Express.Pro.Exceptions;
using WELLATRO.Express.Pro.Functions;
using Xunit;

namespace WELLATROExpressPro.Tests
{
    public class FunctionsTests
    {
        /// <summary>
        /// Fixed date used both as the value of x and as input to the direct date calls.
        /// </summary>
        private static readonly DateTime m_dDate = new DateTime(2026, 12, 16);

        private static object Eval(string text)
        {
            // An empty argument array is enough because these expressions use no variables.
            return new Parser().Parse(text).Evaluate(new object[0]);
        }

        /// <summary>
        /// A parser with the DateTime variable x.
        /// </summary>
        private static Parser DateParser()
        {
            Parser parser = new Parser();
            parser.Variables.Add(new Variable("x", typeof(DateTime)));
            return parser;
        }

        [Theory]
        [InlineData("Sqrt(16)+Abs(Neg(2))", 6.0)]
        [InlineData("Round(2.5)", 2.0)]
        [InlineData("Round(2.5, 0, MathRounding)", 3.0)]
        [InlineData("Round(1.2345, 2)", 1.23)]
        [InlineData("Sin(Pi*0.5)", 1.0)]
        [InlineData("Power(2, 10)+Root(27, 3)+Root(Neg(8), 3)+Log(8, 2)", 1028.0)]
        [InlineData("Int(2.7)+Floor(1.5)+Ceiling(1.5)+Ln(E)+Log10(100)+Exp(0)", 9.0)]
        [InlineData("Cos(0)+Sec(0)+HCos(0)+HSin(0)+ArcTan(1)*4", 3.0 + Math.PI)]
        [InlineData("Cot(ArcCot(2))+ArcCsc(1)*2", 2.0 + Math.PI)]
        [InlineData("Floor(Random())", 0.0)]
        public void MathAndTrigonometry(string text, double expected)
        {
            // Compares to nine decimal places so floating rounding in trigonometry passes.
            // Power(2,10)+Root(27,3)+Root(Neg(8),3)+Log(8,2) is 1024+3-2+3 = 1028, and the
            // Int/Floor/Ceiling row is 2+1+2+1+2+1 = 9. Round(2.5) is expected to give 2 unless
            // MathRounding is passed.
            Assert.Equal(expected, Convert.ToDouble(Eval(text)), 9);
        }

        [Fact]
        public void Lists()
        {
            // Sum(1,2,3) is 6 and Count(1,2) is 2, giving 12.
            Assert.Equal(12.0, Eval("Sum(1,2,3)*Count(1,2)"));
            Assert.Equal(2.0, Eval("Min(4,2,8)"));
            Assert.Equal(8.0, Eval("Max(4,2,8)"));
            Assert.Equal(3.0, Eval("Average(1,2,6)"));
            Parser parser = new Parser();
            parser.StorageType = StorageType.Decimal;
            // With decimal storage the literals stay decimal, so the sum is exactly 0.3m.
            Assert.Equal(0.3m, parser.Parse("Sum(0.1, 0.2)").Evaluate(new object[0]));
        }

        [Theory]
        [InlineData("IIF(2>1, \"y\", \"n\")", "y")]
        [InlineData("IF(1>2, \"y\")", null)]
        [InlineData("In(3, 1, 2, 3)", true)]
        [InlineData("In(\"a\", \"b\", \"c\")", false)]
        [InlineData("IsNull(Null)", true)]
        [InlineData("IsDBNull(Null)", false)]
        [InlineData("And(True, 2>1, False)", false)]
        [InlineData("Or(False, 2>1)", true)]
        public void Logic(string text, object expected)
        {
            // IF with a false condition and no third argument gives null, and the Null constant
            // does not count as DBNull.
            Assert.Equal(expected, Eval(text));
        }

        [Fact]
        public void ShortCircuit()
        {
            // The untaken argument would throw, so getting a result shows it was never evaluated.
            Assert.Equal(1.0, Eval("IIF(True, 1, ToNumber(\"x\"))"));
            Assert.Equal(true, Eval("Or(True, ToNumber(\"x\") > 1)"));
            // Passing false turns short-circuit evaluation off, so every argument runs and
            // ToNumber's error surfaces.
            ExpressionTree tree = new Parser(false).Parse("IIF(True, 1, ToNumber(\"x\"))");
            EvaluateException ex = Assert.Throws<EvaluateException>(() => tree.Evaluate(new object[0]));
            Assert.Contains("not a number", ex.Message);
        }

        [Theory]
        [InlineData("Len(\"abc\")", 3)]
        [InlineData("Left(\"abcdef\", 2)+Mid(\"abcdef\", 2, 3)+Mid(\"abcdef\", 5)", "abbcdef")]
        [InlineData("Substitute(\"a-b-c\", \"-\", \"+\")", "a+b+c")]
        [InlineData("Upper(\"ab\")+Lower(\"CD\")+Trim(\"  e \")", "ABcde")]
        [InlineData("Find(\"c\", \"abcabc\", 4)", 6)]
        [InlineData("Find(\"z\", \"abc\")", 0)]
        [InlineData("ToNumber(\"1.5e2\")", 150.0)]
        [InlineData("Format(x, \"MM/dd/yyyy\")", "12/16/2026")]
        public void Text(string text, object expected)
        {
            CultureInfo culture = CultureInfo.CurrentCulture;
            // The invariant culture fixes how ToNumber reads the number and how Format writes the
            // date; finally restores the previous culture for later tests.
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
            try
            {
                // Left, Mid and Find count from 1: Left gives ab, Mid from 2 for 3 gives bcd, and
                // Mid from 5 gives ef, so abbcdef. Find from 4 finds the second c at 6, and a
                // missing text gives 0.
                Assert.Equal(expected, DateParser().Parse(text).Evaluate(new object[] { m_dDate }));
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void DatesAndTrial()
        {
            Parser parser = DateParser();
            Assert.Equal(true, parser.Parse("Now() > x").Evaluate(new object[] { new DateTime(2000, 1, 1) }));
            // Position 2 is where the function name starts after 1+, counting from 0; the loop
            // below checks the same for each listed name.
            Assert.Equal(2, Assert.Throws<FunctionNotSupportedInTrialVersionException>(
                () => parser.Parse("1+DateAdd(DayInterval, 1, x)")).InvalidCharacterPosition);
            foreach (string name in "Today Year Month Day Hour Minute Second WeekDay DateDiff DatePart Date".Split(' '))
            {
                Assert.Equal(2, Assert.Throws<FunctionNotSupportedInTrialVersionException>(
                    () => parser.Parse("1+" + name + "(x)")).InvalidCharacterPosition);
            }
        }

        [Fact]
        public void WrongArguments()
        {
            Assert.Throws<WrongArgumentsNumberException>(() => new Parser().Parse("Sqrt(1,2)"));
            // InvalidArgumentIndex counts from 1; IIF refuses a number as its condition.
            Assert.Equal(1, Assert.Throws<InvalidArgumentTypeException>(() => new Parser().Parse("Sqrt(\"a\")")).InvalidArgumentIndex);
            Assert.Equal(2, Assert.Throws<InvalidArgumentTypeException>(() => new Parser().Parse("Left(\"a\", \"b\")")).InvalidArgumentIndex);
            Assert.Equal(1, Assert.Throws<InvalidArgumentTypeException>(() => new Parser().Parse("IIF(1, 2, 3)")).InvalidArgumentIndex);
        }

        [Fact]
        public void DateFunctionsCompute()
        {
            // Expected results: the next day, a 15-day difference returned as long, the fourth
            // quarter, the year, day 3 of a week starting on Monday, and the same date built from
            // three doubles.
            Assert.Equal(new DateTime(2026, 12, 17), new DateAddFunction().Evaluate(new object[] { DateInterval.Day, 1.0, m_dDate }));
            Assert.Equal(15L, new DateDiffFunction().Evaluate(new object[] { DateInterval.Day, new DateTime(2026, 12, 1), m_dDate }));
            Assert.Equal(4, new DatePartFunction().Evaluate(new object[] { DateInterval.Quarter, m_dDate }));
            Assert.Equal(2026, new YearFunction().Evaluate(new object[] { m_dDate }));
            Assert.Equal(3, new WeekDayFunction().Evaluate(new object[] { m_dDate, FirstDayOfWeek.Monday }));
            Assert.Equal(m_dDate, new DateFunction().Evaluate(new object[] { 2026.0, 12.0, 16.0 }));
        }
    }
}
