// Stand-in for Small Basic's runtime library: Stack, named stacks of values.
using System.Collections.Generic;

namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class Stack
    {
        private static readonly Dictionary<Primitive, Stack<Primitive>> _stackMap = new Dictionary<Primitive, Stack<Primitive>>();

        public static void PushValue(Primitive stackName, Primitive value)
        {
            lock (_stackMap)
            {
                if (!_stackMap.TryGetValue(stackName, out var stack))
                    _stackMap[stackName] = stack = new Stack<Primitive>();
                stack.Push(value);
            }
        }

        public static Primitive PopValue(Primitive stackName)
        {
            lock (_stackMap)
                return _stackMap.TryGetValue(stackName, out var stack) && stack.Count > 0 ? stack.Pop() : new Primitive("");
        }

        public static Primitive GetCount(Primitive stackName)
        {
            lock (_stackMap)
                return _stackMap.TryGetValue(stackName, out var stack) ? stack.Count : 0;
        }
    }
}
