/*
 * Trigonometric and hyperbolic functions and their inverses. Each is a OneNumberFunction given
 * only a double form, so any argument, decimal included, is converted to double before the Math
 * call. The reciprocal functions are built as 1 divided by the base function.
 */
using System;

namespace WELLATRO.Express.Pro.Functions
{
    // Angles are in radians.

    public class SinFunction : OneNumberFunction
    {
        public SinFunction() : base("Sin", Math.Sin) { }
    }

    public class CosFunction : OneNumberFunction
    {
        public CosFunction() : base("Cos", Math.Cos) { }
    }

    public class TanFunction : OneNumberFunction
    {
        public TanFunction() : base("Tan", Math.Tan) { }
    }

    public class CotFunction : OneNumberFunction
    {
        /// <summary>
        /// Double division: where Math.Tan gives 0, as at x = 0, the result is an infinity rather
        /// than an exception.
        /// </summary>
        public CotFunction() : base("Cot", x => 1 / Math.Tan(x)) { }
    }

    public class SecFunction : OneNumberFunction
    {
        public SecFunction() : base("Sec", x => 1 / Math.Cos(x)) { }
    }

    public class CscFunction : OneNumberFunction
    {
        public CscFunction() : base("Csc", x => 1 / Math.Sin(x)) { }
    }

    public class HSinFunction : OneNumberFunction
    {
        public HSinFunction() : base("HSin", Math.Sinh) { }
    }

    public class HCosFunction : OneNumberFunction
    {
        public HCosFunction() : base("HCos", Math.Cosh) { }
    }

    public class HTanFunction : OneNumberFunction
    {
        public HTanFunction() : base("HTan", Math.Tanh) { }
    }

    public class HCotFunction : OneNumberFunction
    {
        /// <summary>
        /// At x = 0 Math.Tanh gives 0, so HCot(0) is positive infinity in double.
        /// </summary>
        public HCotFunction() : base("HCot", x => 1 / Math.Tanh(x)) { }
    }

    public class HSecFunction : OneNumberFunction
    {
        public HSecFunction() : base("HSec", x => 1 / Math.Cosh(x)) { }
    }

    public class HCscFunction : OneNumberFunction
    {
        public HCscFunction() : base("HCsc", x => 1 / Math.Sinh(x)) { }
    }

    public class ArcSinFunction : OneNumberFunction
    {
        public ArcSinFunction() : base("ArcSin", Math.Asin) { }
    }

    public class ArcCosFunction : OneNumberFunction
    {
        public ArcCosFunction() : base("ArcCos", Math.Acos) { }
    }

    public class ArcTanFunction : OneNumberFunction
    {
        public ArcTanFunction() : base("ArcTan", Math.Atan) { }
    }

    /// <summary>
    /// The inverse cotangent, from 0 to Pi.
    /// </summary>
    public class ArcCotFunction : OneNumberFunction
    {
        /// <summary>
        /// Example: ArcCot(1) = Pi/2 - Pi/4 = Pi/4, and ArcCot(0) = Pi/2.
        /// </summary>
        public ArcCotFunction() : base("ArcCot", x => Math.PI / 2 - Math.Atan(x)) { }
    }

    public class ArcSecFunction : OneNumberFunction
    {
        /// <summary>
        /// Example: ArcSec(2) = Acos(0.5) = Pi/3; for |x| below 1, 1/x lies outside [-1, 1] and
        /// Math.Acos gives NaN.
        /// </summary>
        public ArcSecFunction() : base("ArcSec", x => Math.Acos(1 / x)) { }
    }

    public class ArcCscFunction : OneNumberFunction
    {
        /// <summary>
        /// Same shape: ArcCsc(2) = Asin(0.5) = Pi/6.
        /// </summary>
        public ArcCscFunction() : base("ArcCsc", x => Math.Asin(1 / x)) { }
    }
}
