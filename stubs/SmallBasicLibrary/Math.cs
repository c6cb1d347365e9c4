// Stand-in for Small Basic's runtime library: Math, on the decimal numbers of Primitive.
namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class Math
    {
        public static Primitive Abs(Primitive number) => System.Math.Abs((decimal)number);

        public static Primitive Min(Primitive number1, Primitive number2) => System.Math.Min((decimal)number1, (decimal)number2);

        public static Primitive Max(Primitive number1, Primitive number2) => System.Math.Max((decimal)number1, (decimal)number2);

        // Halves round to even, as System.Math.Round does.
        public static Primitive Round(Primitive number) => System.Math.Round((decimal)number);
    }
}
