' Writes diagnostic lines to a numbered log file once EnableLog has been called. Each entry
' records the time, the message and the calling thread, followed by the CPU time of each thread in
' the process.
Imports System.IO

<Microsoft.SmallBasic.Library.HideFromIntellisense>
Public Module Debug

    Private _isLogEnabled As Boolean
    Private _file As StreamWriter

    Public Sub EnableLog()

        If (_file Is Nothing) Then
            ' Picks the first unused name in the current directory: AppLog_1.log, then
            ' AppLog_2.log, and so on.
            Dim fileIndex As Integer = 1
            While Microsoft.VisualBasic.FileIO.FileSystem.FileExists("AppLog_" & fileIndex & ".log")
                fileIndex = fileIndex + 1
            End While
            Dim logStream = New FileStream("AppLog_" & fileIndex & ".log", FileMode.Create, FileAccess.Write)
            _file = New StreamWriter(logStream)
            _file.AutoFlush = True
        End If

        _isLogEnabled = True

    End Sub


    Public Sub DisableLog()
        _isLogEnabled = False
    End Sub

    Public Sub Log(Message As String)

        If (_isLogEnabled) Then
            _file.WriteLine(DateTime.Now.ToString() & " ( " & DateTime.Now.Millisecond & ") : " & Message & " (Thread: " & System.AppDomain.GetCurrentThreadId & ")")
            For Each k As System.Diagnostics.ProcessThread In Process.GetCurrentProcess().Threads
                ' Ticks are 100 ns, so dividing by 1000 gives units of 0.1 ms; 2.5 seconds of CPU
                ' (25,000,000 ticks) prints 25000.
                _file.WriteLine("    " & k.Id & ": " & CInt(k.TotalProcessorTime.Ticks / 1000) & " (" & CInt(k.PrivilegedProcessorTime.Ticks / 1000) & ")")
            Next
        End If

    End Sub

End Module
