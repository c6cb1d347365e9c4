// Stand-in for Small Basic's runtime library: Program and TextWindow.
namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class Program
    {
        // The folder of the running program.
        public static Primitive Directory =>
            System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location);

        public static void End() => System.Environment.Exit(0);
    }

    [SmallBasicType]
    public static class TextWindow
    {
        // This stand-in never shows a text window, so there is nothing to pause for.
        public static void PauseIfVisible() { }
    }
}
