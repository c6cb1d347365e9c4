// The Spawn example, written as a compiled Small Basic program would be:
//   id = Process.Start(Program.Directory + "/wait.sh")
//   list = Process.GetProcesses()
//   found = list[id] <> ""
//   stopped = Process.Stop(id)
using System;
using Microsoft.SmallBasic.Library;

internal sealed class _SmallBasicProgram
{
    private static Primitive id, list, found, stopped;

    private static void Main()
    {
        id = Spawn.Process.Start(Program.Directory + "/wait.sh");
        Console.WriteLine((string)("Process.Start answered " + id));
        list = Spawn.Process.GetProcesses();
        found = Primitive.GetArrayValue(list, id) != "";
        Console.WriteLine((string)("found in Process.GetProcesses: " + found));
        stopped = Spawn.Process.Stop(id);
        Console.WriteLine((string)("Process.Stop answered " + stopped));
    }
}
