// Runs the Spawn tests under Mono and ends with "N passed, N failed".
using System;
using System.IO;
using System.Linq;
using Primitive = Microsoft.SmallBasic.Library.Primitive;
using Xunit;
using SysProcess = System.Diagnostics.Process;

/// <summary>
/// Runs the tests itself; Xunit supplies only its Assert methods, whose failures arrive here as
/// exceptions.
/// </summary>
internal static class Program
{
    /// <summary>
    /// Run updates these counters, and Main reads them after all three tests have finished.
    /// </summary>
    private static int _passed, _failed;

    private static int Main()
    {
        Run("Start gives an id that GetProcesses lists as id=name, twins too; Stop ends it", StartListStop);
        Run("a failed Start gives -1 and a Stop of an unknown id False", FailedStartAndStop);
        Run("the list is sorted by name and keeps each name beside its own id", ListSortedAndPaired);
        Console.WriteLine($"{_passed} passed, {_failed} failed");
        // A failure gives a non-zero exit code; for example, 2 passed and 1 failed exits with 1.
        return _failed == 0 ? 0 : 1;
    }

    private static void Run(string name, Action test)
    {
        // A test passes when it returns without throwing. Any exception counts as a failure and is
        // printed with its stack trace, and the later tests still run.
        try { test(); _passed++; Console.WriteLine("PASS " + name); }
        catch (Exception e) { _failed++; Console.WriteLine("FAIL " + name + Environment.NewLine + e); }
    }

    // A script whose interpreter is a copy of sh under a name no other process has.
    private static string MakeWaitingScript()
    {
        // Naming the folder after this process's id keeps two concurrent runs from overwriting
        // each other's files.
        string folder = Path.Combine(Path.GetTempPath(), "spawn-tests-" + SysProcess.GetCurrentProcess().Id);
        Directory.CreateDirectory(folder);
        string shell = Path.Combine(folder, "spawnshell");
        File.Copy("/bin/sh", shell, true);
        string script = Path.Combine(folder, "wait.sh");
        File.WriteAllText(script, "#!" + shell + "\nsleep 30\n");
        // The script needs the execute bit to be started directly, and the shell copy needs it to
        // act as the interpreter. WaitForExit ensures both are set before the path is returned.
        SysProcess.Start("chmod", "+x \"" + shell + "\" \"" + script + "\"").WaitForExit();
        return script;
    }

    private static void StartListStop()
    {
        string script = MakeWaitingScript();
        Primitive id = Spawn.Process.Start(script);
        Assert.True(id > 0, "Start gave " + id);
        // The name is read from the operating system, so the listing is compared with what the
        // system reports.
        string name = SysProcess.GetProcessById(id).ProcessName;
        // A second process of the same name is listed beside the first.
        Primitive twin = Spawn.Process.Start(script);

        Primitive list = Spawn.Process.GetProcesses();
        // This checks the raw text format, id=name followed by a semicolon, as well as lookup
        // through GetArrayValue.
        Assert.Contains(id + "=" + name + ";", (string)list);
        Assert.Equal(name, (string)Primitive.GetArrayValue(list, id));
        Assert.Equal(name, (string)Primitive.GetArrayValue(list, twin));

        Assert.Equal("True", (string)Spawn.Process.Stop(id));
        Assert.Equal("True", (string)Spawn.Process.Stop(twin));
        // Stop may return before the process has exited, so the list is polled until the id reads
        // back as the empty string.
        Assert.Equal("", (string)Primitive.GetArrayValue(WaitUntilGone(id), id));
    }

    private static Primitive WaitUntilGone(int id)
    {
        // This polls at most 50 times, 100 ms apart, which is about five seconds.
        for (int i = 0; i < 50; i++)
        {
            Primitive list = Spawn.Process.GetProcesses();
            if (Primitive.GetArrayValue(list, id) == "") return list;
            System.Threading.Thread.Sleep(100);
        }
        // Once the time runs out, the last listing is returned anyway, so the caller's assertion
        // reports the failure.
        return Spawn.Process.GetProcesses();
    }

    private static void FailedStartAndStop()
    {
        Assert.Equal("-1", (string)Spawn.Process.Start("/no/such/program"));
        // The test expects no running process to have int.MaxValue as its id.
        Assert.Equal("False", (string)Spawn.Process.Stop(int.MaxValue));
    }

    private static void ListSortedAndPaired()
    {
        // The snapshots taken before and after the call limit the name check to processes that
        // existed throughout.
        var before = SysProcess.GetProcesses().ToDictionary(p => p.Id, p => p.ProcessName);
        string text = Spawn.Process.GetProcesses();
        var after = SysProcess.GetProcesses().ToDictionary(p => p.Id, p => p.ProcessName);
        // The text is split into semicolon-separated id=name pairs, and the empty entry after the
        // trailing semicolon is dropped.
        var pairs = text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(p => p.Split('=')).Select(p => new { Id = int.Parse(p[0]), Name = p[1] }).ToList();
        Assert.True(pairs.Count > 1);
        for (int i = 1; i < pairs.Count; i++)
            Assert.True(string.Compare(pairs[i - 1].Name, pairs[i].Name) <= 0, pairs[i - 1].Name + " before " + pairs[i].Name);

        Primitive list = text;
        foreach (var pair in pairs)
        {
            Assert.Equal(pair.Name, (string)Primitive.GetArrayValue(list, pair.Id));
            // Only where the process kept its name (kernel workers rename themselves) and lived throughout.
            if (before.TryGetValue(pair.Id, out string was) && after.TryGetValue(pair.Id, out string now) && was == now)
                Assert.Equal(was, pair.Name);
        }
    }
}
