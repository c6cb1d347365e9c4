Imports Microsoft.SmallBasic.Library

''' <summary>
''' Runs each test, prints PASS or FAIL, and ends with "N passed, N failed".
''' </summary>
Module TestRunner
    Private Passed As Integer
    Private Failed As Integer

    Function RunAll() As Integer
        SmallBasicTests.Run()
        InteropTests.Run()
        XmlTests.Run()
        DataFileTests.Run()
        SettingsTests.Run()
        DebugTests.Run()
        KeyboardTests.Run()
        InstancesTests.Run()
        EvalTests.Run()
        FTPTests.Run()
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        Return If(Failed = 0, 0, 1)
    End Function

    Sub Check(ByVal Name As String, ByVal Test As Action)
        Try
            Test()
            Passed += 1
            Console.WriteLine("PASS " & Name)
        Catch ex As Exception
            Failed += 1
            Console.WriteLine("FAIL " & Name & vbLf & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Waits up to five seconds for a condition that another thread makes true.
    ''' </summary>
    Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        For i = 1 To 250
            If Condition() Then Return True
            Threading.Thread.Sleep(20)
        Next
        Return Condition()
    End Function

    ''' <summary>
    ''' A Small Basic array with keys 0, 1, 2 and so on, as Interop takes its arguments.
    ''' </summary>
    Function Args(ParamArray Values As Primitive()) As Primitive
        Dim Result As Primitive = ""
        For i = 0 To Values.Length - 1
            Result = Primitive.SetArrayValue(Values(i), Result, i)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Reads or writes a variable of the program as its subs see it.
    ''' </summary>
    Function Variable(ByVal Name As String) As String
        Return CStr(GetType(SmallBasicProgram).GetField(Name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing).ToString())
    End Function

    Sub SetVariable(ByVal Name As String, ByVal Value As Primitive)
        GetType(SmallBasicProgram).GetField(Name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, Value)
    End Sub

    Function TempFolder() As String
        Dim Folder = IO.Path.Combine(IO.Path.GetTempPath(), "zenlanix-tests-" & Diagnostics.Process.GetCurrentProcess().Id)
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module
