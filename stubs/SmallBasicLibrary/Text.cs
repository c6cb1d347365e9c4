// Stand-in for Small Basic's runtime library: Text, string helpers with positions from 1.
namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class Text
    {
        public static Primitive GetCharacter(Primitive characterCode) => ((char)(int)characterCode).ToString();

        public static Primitive GetLength(Primitive text) => ((string)text).Length;

        public static Primitive GetSubText(Primitive text, Primitive start, Primitive length)
        {
            string s = text;
            int from = System.Math.Max((int)start, 1) - 1;
            int count = System.Math.Min((int)length, s.Length - from);
            return from >= s.Length || count <= 0 ? "" : s.Substring(from, count);
        }

        public static Primitive GetSubTextToEnd(Primitive text, Primitive start)
        {
            string s = text;
            int from = System.Math.Max((int)start, 1) - 1;
            return from >= s.Length ? "" : s.Substring(from);
        }

        public static Primitive GetIndexOf(Primitive text, Primitive subText)
        {
            string part = subText;
            return part.Length == 0 ? 0 : ((string)text).IndexOf(part, System.StringComparison.Ordinal) + 1;
        }

        public static Primitive ConvertToUpperCase(Primitive text) => ((string)text).ToUpper();
    }
}
