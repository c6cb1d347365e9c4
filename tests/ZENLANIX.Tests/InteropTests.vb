Imports Microsoft.SmallBasic.Library

Module InteropTests
    Sub Run()
        Check("Interop.CreateObject with arguments, CallSub, then its text through ToString", Sub()
            Dim Builder = ZENLANIX.Interop.CreateObject("System.Text.StringBuilder", Args("STR://ab"))
            Assert.StartsWith("OBJ://", CStr(Builder))
            ' Append returns the same builder, which keeps its handle.
            Assert.Equal(CStr(Builder), CStr(ZENLANIX.Interop.CallSub(Builder, "Append", Args("cd"))))
            Assert.Equal("abcd", CStr(ZENLANIX.Interop.ToString(Builder)))
            ' An unknown type gives "" rather than an exception, because an exception would make
            ' Check report FAIL.
            Assert.Equal("", CStr(ZENLANIX.Interop.CreateObject("No.Such.Type", "")))
        End Sub)

        Check("Interop.GetPropertyValue and SetPropertyValue", Sub()
            Dim Builder = ZENLANIX.Interop.CreateObject("System.Text.StringBuilder", Args("STR://abcd"))
            Assert.Equal("INT://4", CStr(ZENLANIX.Interop.GetPropertyValue(Builder, "Length", "")))
            ' Setting Length to 2 cuts "abcd" to "ab". The call returns "True", and it returns
            ' "False" for a member that does not exist.
            Assert.Equal("True", CStr(ZENLANIX.Interop.SetPropertyValue(Builder, "Length", 2, "")))
            Assert.Equal("ab", CStr(ZENLANIX.Interop.ToString(Builder)))
            Assert.Equal("False", CStr(ZENLANIX.Interop.SetPropertyValue(Builder, "NoSuchProperty", 2, "")))
            ' A public field is read when no property has the name.
            Assert.Equal("INT://2147483647", CStr(ZENLANIX.Interop.GetPropertyValue("INT://5", "MaxValue", "")))
        End Sub)

        Check("Interop.CallSharedSub picks the overload from the arguments' types", Sub()
            ' The overload follows the argument types: 3 and 7 pick the Int32 Max and give an INT
            ' result, while 3.25 and 7.5 pick the Double Max and give DBL.
            Assert.Equal("INT://7", CStr(ZENLANIX.Interop.CallSharedSub("System.Math", "Max", Args(3, 7))))
            Assert.Equal("DBL://7.5", CStr(ZENLANIX.Interop.CallSharedSub("System.Math", "Max", Args(3.25, 7.5))))
        End Sub)

        Check("Interop.ToNativeArray, ConvertNativeArray and GetDefault", Sub()
            ' 1 and 3 become Int32 and "two" becomes String. Passing "False" to ConvertNativeArray
            ' gives the plain values, and "True" gives them with their type prefixes.
            Dim Native = ZENLANIX.Interop.ToNativeArray(Args(1, "two", 3))
            Assert.Equal("0=1;1=two;2=3;", CStr(ZENLANIX.Interop.ConvertNativeArray(Native, "False")))
            Assert.Equal("0=INT://1;1=STR://two;2=INT://3;", CStr(ZENLANIX.Interop.ConvertNativeArray(Native, "True")))
            Assert.Equal("STR://two", CStr(ZENLANIX.Interop.GetDefault(Native, 1)))
            ' Converting to Int32, the item "two" cannot be read as a number and becomes 0, while
            ' 1 and 3 keep their values.
            Dim Typed = ZENLANIX.Interop.ToTypedNativeArray(Args(1, "two", 3), "System.Int32")
            Assert.Equal("0=1;1=0;2=3;", CStr(ZENLANIX.Interop.ConvertNativeArray(Typed, "False")))
        End Sub)

        Check("Interop.ReleaseObject frees a handle and InteropObjectsAmount counts the rest", Sub()
            ' Before includes handles left by earlier checks, so each count below is compared with
            ' it rather than with a fixed number.
            Dim Before = CInt(ZENLANIX.Interop.InteropObjectsAmount)
            Dim Builder = ZENLANIX.Interop.CreateObject("System.Text.StringBuilder", "")
            Assert.Equal(Before + 1, CInt(ZENLANIX.Interop.InteropObjectsAmount))
            ZENLANIX.Interop.ReleaseObject(Builder)
            Assert.Equal(Before, CInt(ZENLANIX.Interop.InteropObjectsAmount))
            ' Once released, the handle no longer names an object and gives "".
            Assert.Equal("", CStr(ZENLANIX.Interop.ToString(Builder)))
            ' Objects wrapped and released on another thread meanwhile do not disturb the ones wrapped here.
            Dim Other As New Threading.Thread(Sub()
                                                  For i = 1 To 2000
                                                      ZENLANIX.Interop.ReleaseObject(ZENLANIX.Interop.CreateObject("System.Object", ""))
                                                  Next
                                              End Sub)
            Other.Start()
            Dim Kept As New List(Of String)
            For i = 1 To 2000
                Kept.Add(ZENLANIX.Interop.CreateObject("System.Object", ""))
            Next
            Other.Join()
            ' If the two threads clashed while handles were being made, some CreateObject call
            ' here could return "". The check requires all 2000 to have succeeded.
            Assert.DoesNotContain("", Kept)
            ' The other thread releases every object it makes, so only the 2000 kept here add to
            ' the count.
            Assert.Equal(Before + 2000, CInt(ZENLANIX.Interop.InteropObjectsAmount))
            ' Releasing the kept handles brings the count back to Before for later checks.
            Kept.ForEach(Sub(H) ZENLANIX.Interop.ReleaseObject(H))
        End Sub)

        Check("Interop's To... conversions and how plain text is read", Sub()
            Assert.Equal("2.5", CStr(ZENLANIX.Interop.ToNumber("DBL://2.5")))
            ' Text that is not a number gives 0.
            Assert.Equal("0", CStr(ZENLANIX.Interop.ToNumber("abc")))
            Assert.Equal("STR://5", CStr(ZENLANIX.Interop.ToNativeString(5)))
            Assert.Equal("INT://7", CStr(ZENLANIX.Interop.ToNativeInteger("7")))
            Assert.Equal("DBL://2.5", CStr(ZENLANIX.Interop.ToNativeDouble("2.5")))
            Assert.Equal("BOO://True", CStr(ZENLANIX.Interop.ToNativeBoolean("True")))
            ' "007" does not print back as itself, so it stays text.
            Assert.Equal("STR://007", CStr(ZENLANIX.Interop.CallSharedSub("System.String", "Copy", Args("007"))))
            Assert.Equal("INT://12", CStr(ZENLANIX.Interop.CallSharedSub("System.Math", "Abs", Args(-12))))
        End Sub)

        Check("Interop.ConvertSubToDelegate and InvokeDelegate run the sub", Sub()
            SetVariable("counter", 0)
            ' The program sub is looked up by name. counter is read straight after InvokeDelegate,
            ' so the sub is expected to have run before the call returns.
            Dim Handler = ZENLANIX.Interop.ConvertSubToDelegate("IncrementCounter")
            ZENLANIX.Interop.InvokeDelegate(Handler, "")
            Assert.Equal("1", Variable("counter"))
        End Sub)

        Check("Interop.ConvertDelegate to System.EventHandler, AddEventHandler and RemoveEventHandler", Sub()
            SetVariable("counter", 0)
            ' Component.Disposed takes a System.EventHandler, so the wrapped sub is converted to
            ' that delegate type before it is attached.
            Dim Handler = ZENLANIX.Interop.ConvertDelegate(ZENLANIX.Interop.ConvertSubToDelegate("IncrementCounter"), "System.EventHandler")
            ' A type name without its assembly is looked up in the assemblies ZENLANIX references.
            Dim Component = ZENLANIX.Interop.CreateObject("System.ComponentModel.Component", "")
            Assert.Equal("True", CStr(ZENLANIX.Interop.AddEventHandler(Component, "Disposed", Handler)))
            ' Dispose raises Disposed, which runs IncrementCounter once.
            ZENLANIX.Interop.CallSub(Component, "Dispose", "")
            Assert.Equal("1", Variable("counter"))
            Assert.Equal("True", CStr(ZENLANIX.Interop.RemoveEventHandler(Component, "Disposed", Handler)))
            ' After the handler is removed, a second Dispose must leave counter at 1.
            ZENLANIX.Interop.CallSub(Component, "Dispose", "")
            Assert.Equal("1", Variable("counter"))
            ' A handler of another type is refused.
            Assert.Equal("False", CStr(ZENLANIX.Interop.AddEventHandler(Component, "Disposed", ZENLANIX.Interop.ConvertSubToDelegate("IncrementCounter"))))
        End Sub)
    End Sub
End Module
