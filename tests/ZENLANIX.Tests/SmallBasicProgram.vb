Imports Microsoft.SmallBasic.Library

''' <summary>
''' Stands for a compiled Small Basic program: ZENLANIX.SmallBasic finds this entry module's private
''' fields and subs as the program's variables and subs, as it finds the timetable's.
''' </summary>
Module SmallBasicProgram
    Private counter As Primitive
    Private ticks As Primitive
    Private width As Primitive
    Private height As Primitive
    Private total As Primitive
    Private items As Primitive
    Private chosen As Primitive

    ''' <summary>
    ''' Starts through Instances.MainSub, whose default sub runs the tests; a child started with
    ''' /main:NAME runs that sub instead.
    ''' </summary>
    Friend Sub Main()
        ZENLANIX.Instances.MainSub("RunTests")
    End Sub

    Private Sub RunTests()
        Environment.Exit(TestRunner.RunAll())
    End Sub

    Private Sub IncrementCounter()
        counter = counter + 1
    End Sub

    Private Sub PushAnswer()
        Stack.PushValue("ReturnValue", "answer " & counter.ToString())
    End Sub

    Private Sub Tick()
        ticks = ticks + 1
    End Sub

    Private Sub WaitForever()
        Do
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub ChooseMe()
        Console.WriteLine("ChooseMe ran")
    End Sub

    Private Sub PrintSetting()
        Console.WriteLine(ZENLANIX.Settings.Get("colour").ToString())
    End Sub
End Module
