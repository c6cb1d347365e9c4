// Stand-in for Small Basic's runtime library: Array, the named arrays of a program.
using System.Collections.Generic;

namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class Array
    {
        private static Dictionary<Primitive, Dictionary<Primitive, Primitive>> _arrayMap =
            new Dictionary<Primitive, Dictionary<Primitive, Primitive>>();

        public static void SetValue(Primitive arrayName, Primitive index, Primitive value)
        {
            lock (_arrayMap)
            {
                if (!_arrayMap.TryGetValue(arrayName, out var map))
                    _arrayMap[arrayName] = map = new Dictionary<Primitive, Primitive>();
                map[index] = value;
            }
        }

        public static Primitive GetValue(Primitive arrayName, Primitive index)
        {
            lock (_arrayMap)
                return _arrayMap.TryGetValue(arrayName, out var map) && map.TryGetValue(index, out var value) ? value : new Primitive("");
        }

        // Takes the name of an array made with SetValue, or an array value.
        public static Primitive GetItemCount(Primitive array)
        {
            lock (_arrayMap)
                if (_arrayMap.TryGetValue(array, out var map)) return map.Count;
            return array.ArrayCount;
        }
    }
}
