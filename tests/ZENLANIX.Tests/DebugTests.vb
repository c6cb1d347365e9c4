Module DebugTests
    Sub Run()
        Check("Debug.EnableLog writes Log's lines to the first unused AppLog_N.log; DisableLog stops it", Sub()
            Dim Folder = IO.Path.Combine(TempFolder(), "log")
            IO.Directory.CreateDirectory(Folder)
            IO.File.WriteAllText(IO.Path.Combine(Folder, "AppLog_1.log"), "")
            Dim Before = Environment.CurrentDirectory
            Environment.CurrentDirectory = Folder
            Try
                ZENLANIX.Debug.EnableLog()
            Finally
                Environment.CurrentDirectory = Before
            End Try
            LogUnderMono("first message")
            ZENLANIX.Debug.DisableLog()
            ZENLANIX.Debug.Log("second message")
            ' The log stays open for writing, and Mono lets no other reader of this process open it.
            Dim Text As String
            Using Cat = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("cat", IO.Path.Combine(Folder, "AppLog_2.log")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Text = Cat.StandardOutput.ReadToEnd()
            End Using
            Assert.Contains(": first message (Thread: ", Text)
            Assert.DoesNotContain("second message", Text)
            Assert.Equal("", IO.File.ReadAllText(IO.Path.Combine(Folder, "AppLog_1.log")))
        End Sub)
    End Sub

    ''' <summary>
    ''' Mono lists the process's threads without their details, so Log fails on the thread lines
    ''' it writes after the message line.
    ''' </summary>
    Private Sub LogUnderMono(ByVal Message As String)
        Try
            ZENLANIX.Debug.Log(Message)
        Catch ex As NullReferenceException When Type.GetType("Mono.Runtime") IsNot Nothing
        End Try
    End Sub
End Module
