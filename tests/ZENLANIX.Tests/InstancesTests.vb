Imports Microsoft.SmallBasic.Library

Module InstancesTests
    Sub Run()
        ' RunChild starts a second copy of this program with /main:ChooseMe.
        ' SmallBasicProgram.Main passes "RunTests" to MainSub as the default, so this check passes
        ' only if the command-line name wins and the child prints "ChooseMe ran" instead of
        ' running the tests again.
        Check("Instances.MainSub runs the sub that /main: names on the command line", Sub()
            Assert.Equal("ChooseMe ran", RunChild("ChooseMe"))
        End Sub)

        Check("Instances: this program is the main instance, and instance -1 is this program", Sub()
            Assert.Equal("True", CStr(ZENLANIX.Instances.IsMainInstance))
            Assert.Equal("-1", CStr(ZENLANIX.Instances.MainInstance))
            SetVariable("counter", 0)
            ' The check polls with WaitFor instead of reading counter at once, so it passes
            ' whether CallSub finishes the sub before it returns or later on another thread.
            ZENLANIX.Instances.CallSub(-1, "IncrementCounter")
            Assert.True(WaitFor(Function() Variable("counter") = "1"))
            ' The name is written as "CHOSEN" and read back through the field chosen, so the check
            ' expects names to match regardless of case. The "k"/"K" array key below expects the
            ' same.
            ZENLANIX.Instances.SetVariable(-1, "CHOSEN", "yes")
            Assert.Equal("yes", Variable("chosen"))
            Assert.Equal("yes", CStr(ZENLANIX.Instances.GetVariable(-1, "chosen")))
            ZENLANIX.Instances.SetArrayItem(-1, "shared", "k", "v")
            Assert.Equal("v", CStr(ZENLANIX.Instances.GetArrayItem(-1, "shared", "K")))
            Assert.Equal("1", CStr(ZENLANIX.Instances.GetArrayLength(-1, "shared")))
            ZENLANIX.SmallBasic.CreateEvent("Ping")
            ZENLANIX.SmallBasic.RegisterSubToEvent("Ping", "IncrementCounter")
            ZENLANIX.Instances.RaiseEvent(-1, "Ping")
            ' counter is checked with no wait, so RaiseEvent is expected to have run
            ' IncrementCounter before it returns, moving counter from 1 to 2.
            Assert.Equal("2", Variable("counter"))
        End Sub)
    End Sub

    ''' <summary>
    ''' Runs this program again with /main:SubName and gives what it printed.
    ''' </summary>
    Function RunChild(ByVal SubName As String) As String
        ' The path is quoted so that a location containing spaces stays one argument.
        Dim Info As New Diagnostics.ProcessStartInfo("mono", """" & Reflection.Assembly.GetEntryAssembly().Location & """ /main:" & SubName) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using Child = Diagnostics.Process.Start(Info)
            ' All output is read before WaitForExit, because a child that fills the redirected
            ' pipe would block while this process waits for it to exit.
            Dim Output = Child.StandardOutput.ReadToEnd()
            Child.WaitForExit()
            ' Trim drops the newline that Console.WriteLine adds.
            Return Output.Trim()
        End Using
    End Function
End Module
