// Stand-in for Small Basic's runtime library: the attributes and delegates that extensions use.
using System;

namespace Microsoft.SmallBasic.Library
{
    // Marks a class whose public static members Small Basic programs call as an object.
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SmallBasicTypeAttribute : Attribute { }

    // Hides a member or class from the editor's completion list.
    [AttributeUsage(AttributeTargets.All)]
    public sealed class HideFromIntellisenseAttribute : Attribute { }

    public delegate void SmallBasicCallback();
}

namespace Microsoft.SmallBasic.Library.Internal
{
    public delegate object InvokeHelperWithReturn();
}
