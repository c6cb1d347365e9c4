Imports Microsoft.SmallBasic.Library

Module EvalTests
    Sub Run()
        Check("SmallBasic.Eval runs Small Basic code on the program's variables and subs", Sub()
            SetVariable("counter", 0)
            SetVariable("items", "")
            ' The code goes through each SB2VB rewrite: EndFor, EndIf, the For header, an array
            ' assignment and an array read. Eval answers "True" only if compiling and running got
            ' through.
            Assert.Equal("True", CStr(ZENLANIX.SmallBasic.Eval(
                "total = 0" & vbCrLf &
                "For k = 1 To 4" & vbCrLf &
                "  total = total + k" & vbCrLf &
                "EndFor" & vbCrLf &
                "items[2] = ""two""" & vbCrLf &
                "If items[2] = ""two"" Then" & vbCrLf &
                "  IncrementCounter()" & vbCrLf &
                "EndIf")))
            ' The loop adds 1 + 2 + 3 + 4, which is 10.
            Assert.Equal("10", Variable("total"))
            ' An array assigned only at index 2 is stored as the text "2=two;".
            Assert.Equal("2=two;", Variable("items"))
            ' counter moves from 0 to 1 only if the If branch ran, which needs the rewritten array
            ' read to give "two".
            Assert.Equal("1", Variable("counter"))
        End Sub)

        Check("Instances.EvalCode on instance -1 evaluates in this program", Sub()
            ZENLANIX.Instances.EvalCode(-1, "chosen = ""by eval""")
            Assert.Equal("by eval", Variable("chosen"))
        End Sub)

        Check("Interop.ConvertDelegate compiles a converter for another delegate type, once", Sub()
            SetVariable("counter", 0)
            ' ElapsedEventHandler is neither of the two types with converters of their own, so
            ' this first call compiles one from the DelegateConverter resource.
            Dim Handler = ZENLANIX.Interop.ConvertDelegate(ZENLANIX.Interop.ConvertSubToDelegate("IncrementCounter"), "System.Timers.ElapsedEventHandler")
            Dim Timer = ZENLANIX.Interop.CreateObject("System.Timers.Timer, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", Args("DBL://20"))
            Assert.Equal("True", CStr(ZENLANIX.Interop.AddEventHandler(Timer, "Elapsed", Handler)))
            ' With AutoReset off, the timer raises Elapsed once, so counter stops at 1.
            ZENLANIX.Interop.SetPropertyValue(Timer, "AutoReset", "False", "")
            ZENLANIX.Interop.CallSub(Timer, "Start", "")
            ' Elapsed is raised on another thread, so the test waits for the counter instead of
            ' reading it at once.
            Assert.True(WaitFor(Function() Variable("counter") = "1"))

            Dim Second = ZENLANIX.Interop.ConvertDelegate(ZENLANIX.Interop.ConvertSubToDelegate("Tick"), "System.Timers.ElapsedEventHandler")
            Assert.NotEqual(CStr(Handler), CStr(Second))
            ' The delegates differ, yet both converters come from one assembly, which shows that
            ' the second call used the cached compile.
            Assert.Equal(CStr(ConverterAssembly(Handler)), CStr(ConverterAssembly(Second)))
        End Sub)
    End Sub

    ''' <summary>
    ''' The handle of the assembly that holds a delegate's converter; one object keeps one handle.
    ''' </summary>
    Private Function ConverterAssembly(ByVal Handler As Primitive) As Primitive
        ' Target is the converter instance that ConvertDelegate bound the delegate to.
        Dim Converter = ZENLANIX.Interop.GetPropertyValue(Handler, "Target", "")
        Return ZENLANIX.Interop.GetPropertyValue(ZENLANIX.Interop.CallSub(Converter, "GetType", ""), "Assembly", "")
    End Function
End Module
