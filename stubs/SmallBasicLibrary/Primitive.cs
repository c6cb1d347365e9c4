// Stand-in for Small Basic's runtime library: Primitive, the one value type of Small Basic.
// Every value is text; numbers and arrays are text too.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Microsoft.SmallBasic.Library
{
    public struct Primitive
    {
        private readonly string _primitive;
        // The entries of an array value, in order of first insertion; null for any other value.
        private readonly Dictionary<Primitive, Primitive> _arrayMap;

        public Primitive(string primitiveText)
        {
            _primitive = primitiveText ?? "";
            _arrayMap = ParseArray(_primitive);
        }

        private Primitive(Dictionary<Primitive, Primitive> map)
        {
            var text = new StringBuilder();
            foreach (var entry in map)
                text.Append(Escape(entry.Key)).Append('=').Append(Escape(entry.Value)).Append(';');
            _primitive = text.ToString();
            _arrayMap = map.Count == 0 ? null : map;
        }

        private string Text => _primitive ?? "";

        private bool IsNumber => TryNumber(Text, out _);

        public override string ToString() => Text;

        public override bool Equals(object obj) =>
            obj is Primitive other && string.Equals(Text, other.Text, StringComparison.OrdinalIgnoreCase);

        public override int GetHashCode() => StringComparer.OrdinalIgnoreCase.GetHashCode(Text);

        // Numbers

        private static bool TryNumber(string text, out decimal value) =>
            decimal.TryParse(text, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowExponent,
                CultureInfo.InvariantCulture, out value);

        private decimal Number => TryNumber(Text, out var value) ? value : 0m;

        private static Primitive FromNumber(decimal value) =>
            new Primitive((value / 1.000000000000000000000000000000000m).ToString(CultureInfo.InvariantCulture));

        public static Primitive operator +(Primitive a, Primitive b) =>
            a.IsNumber && b.IsNumber ? FromNumber(a.Number + b.Number) : new Primitive(a.Text + b.Text);

        public static Primitive operator -(Primitive a, Primitive b) => FromNumber(a.Number - b.Number);

        public static Primitive operator *(Primitive a, Primitive b) => FromNumber(a.Number * b.Number);

        // Division by zero gives 0 rather than ending the program.
        public static Primitive operator /(Primitive a, Primitive b) => b.Number == 0 ? FromNumber(0) : FromNumber(a.Number / b.Number);

        public static Primitive operator -(Primitive a) => FromNumber(-a.Number);

        public static bool operator ==(Primitive a, Primitive b) =>
            a.IsNumber && b.IsNumber ? a.Number == b.Number : string.Equals(a.Text, b.Text, StringComparison.OrdinalIgnoreCase);

        public static bool operator !=(Primitive a, Primitive b) => !(a == b);

        // Text on the right is compared as a Primitive; without these, comparing a Primitive with a
        // string would be ambiguous between this type's operators and the string's.
        public static bool operator ==(Primitive a, string b) => a == new Primitive(b);

        public static bool operator !=(Primitive a, string b) => !(a == new Primitive(b));

        public static bool operator <(Primitive a, Primitive b) => a.Number < b.Number;

        public static bool operator >(Primitive a, Primitive b) => a.Number > b.Number;

        public static bool operator <=(Primitive a, Primitive b) => a.Number <= b.Number;

        public static bool operator >=(Primitive a, Primitive b) => a.Number >= b.Number;

        // Conversions

        public static implicit operator Primitive(string value) => new Primitive(value);

        public static implicit operator Primitive(int value) => FromNumber(value);

        public static implicit operator Primitive(long value) => FromNumber(value);

        public static implicit operator Primitive(float value) => FromDouble(value);

        public static implicit operator Primitive(double value) => FromDouble(value);

        public static implicit operator Primitive(decimal value) => FromNumber(value);

        public static implicit operator Primitive(bool value) => new Primitive(value ? "True" : "False");

        public static implicit operator string(Primitive value) => value.Text;

        public static implicit operator int(Primitive value) => (int)value.Number;

        public static implicit operator double(Primitive value) => (double)value.Number;

        public static implicit operator decimal(Primitive value) => value.Number;

        public static implicit operator bool(Primitive value) => string.Equals(value.Text, "true", StringComparison.OrdinalIgnoreCase);

        private static Primitive FromDouble(double value)
        {
            if (double.IsNaN(value) || double.IsInfinity(value) || System.Math.Abs(value) > 7.9e28)
                return new Primitive(value.ToString("R", CultureInfo.InvariantCulture));
            return FromNumber((decimal)value);
        }

        // Arrays

        public static Primitive SetArrayValue(Primitive value, Primitive array, Primitive index)
        {
            var map = new Dictionary<Primitive, Primitive>();
            bool replaced = false;
            if (array._arrayMap != null)
                foreach (var entry in array._arrayMap)
                {
                    if (entry.Key.Equals(index))
                    {
                        replaced = true;
                        // An empty value removes the entry.
                        if (value.Text.Length > 0) map[entry.Key] = value;
                    }
                    else map[entry.Key] = entry.Value;
                }
            if (!replaced && value.Text.Length > 0) map[index] = value;
            return new Primitive(map);
        }

        public static Primitive GetArrayValue(Primitive array, Primitive index) =>
            array._arrayMap != null && array._arrayMap.TryGetValue(index, out var value) ? value : new Primitive("");

        public static Primitive ConvertFromMap(Dictionary<Primitive, Primitive> map) =>
            new Primitive(new Dictionary<Primitive, Primitive>(map));

        internal int ArrayCount => _arrayMap?.Count ?? 0;

        private static string Escape(string text) =>
            text.Replace("\\", "\\\\").Replace("=", "\\=").Replace(";", "\\;");

        // Reads "index=value;" entries; text that does not follow that form is no array.
        private static Dictionary<Primitive, Primitive> ParseArray(string text)
        {
            if (text.Length == 0 || text[text.Length - 1] != ';' || text.IndexOf('=') < 0) return null;
            var map = new Dictionary<Primitive, Primitive>();
            var part = new StringBuilder();
            string key = null;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (c == '\\' && i + 1 < text.Length) part.Append(text[++i]);
                else if (c == '=' && key == null) { key = part.ToString(); part.Clear(); }
                else if (c == ';')
                {
                    if (key == null) return null;
                    map[new Primitive(key)] = new Primitive(part.ToString());
                    key = null;
                    part.Clear();
                }
                else part.Append(c);
            }
            return map;
        }
    }
}
