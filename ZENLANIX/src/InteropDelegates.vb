Imports System.CodeDom.Compiler
Imports System.Reflection
Imports Microsoft.SmallBasic.Library

Partial Public Module Interop
    ''' <summary>
    ''' Wraps a Small Basic sub's delegate in a delegate of the named type, which must return
    ''' nothing; its arguments are dropped. EventHandler and RoutedEventHandler have converters of
    ''' their own; any other type gets one compiled from the DelegateConverter resource, once.
    ''' </summary>
    Friend Function ConvertDelegate(ByVal D As [Delegate], ByVal DelegateTypeName As String) As [Delegate]
        Dim Callback = DirectCast(D, SmallBasicCallback)
        Dim T As Type = GetTypeByName(DelegateTypeName)
        ' Compared by name, so that no WPF type is loaded where WPF is missing.
        Select Case T.FullName
            Case "System.EventHandler"
                Return [Delegate].CreateDelegate(T, New EventHandlerConverter(Callback), "Main")
            Case "System.Windows.RoutedEventHandler"
                Return [Delegate].CreateDelegate(T, New RoutedEventHandlerConverter(Callback), "Main")
        End Select

        Dim Converter As Reflection.Assembly = Nothing
        SyncLock CompiledConverters
            If Not CompiledConverters.TryGetValue(T.AssemblyQualifiedName, Converter) Then
                Converter = CompileConverter(T)
                CompiledConverters.Add(T.AssemblyQualifiedName, Converter)
            End If
        End SyncLock
        Dim Instance = Activator.CreateInstance(Converter.GetType("DelegateConverter", True), Callback)
        Return [Delegate].CreateDelegate(T, Instance, "Main")
    End Function

    Private Function CompileConverter(ByVal DelegateType As Type) As Reflection.Assembly
        Dim Invoke As MethodInfo = DelegateType.GetMethod("Invoke")
        Dim Options As New CompilerParameters With {.GenerateExecutable = False, .GenerateInMemory = True}
        Options.ReferencedAssemblies.Add(GetType(SmallBasicCallback).Assembly.Location)
        Options.ReferencedAssemblies.Add(GetType(Object).Assembly.Location)
        Dim Params As New List(Of String)
        For Each P In Invoke.GetParameters()
            Params.Add(If(P.ParameterType.IsByRef, "ByRef ", "ByVal ") & "p" & Params.Count & " As " & VBTypeName(P.ParameterType))
        Next
        For Each Used In Invoke.GetParameters().Select(Function(P) P.ParameterType).Concat({DelegateType})
            Dim Location = Used.Assembly.Location
            If Not Options.ReferencedAssemblies.Contains(Location) Then Options.ReferencedAssemblies.Add(Location)
        Next
        Dim Code = My.Resources.DelegateConverter.Replace("$PARAMETERS$", String.Join(", ", Params))
        Dim Results = New VBCodeProvider().CompileAssemblyFromSource(Options, Code)
        If Results.Errors.HasErrors Then Throw New InvalidOperationException(Results.Errors(0).ToString())
        Return Results.CompiledAssembly
    End Function

    ''' <summary>
    ''' The type as Visual Basic source names it: "System.Collections.Generic.List(Of System.String)".
    ''' </summary>
    Private Function VBTypeName(ByVal T As Type) As String
        If T.IsByRef Then Return VBTypeName(T.GetElementType())
        If T.IsArray Then Return VBTypeName(T.GetElementType()) & "(" & New String(","c, T.GetArrayRank() - 1) & ")"
        Dim Name = "Global." & If(T.Namespace Is Nothing, "", T.Namespace & ".") & T.Name
        If T.IsNested Then Name = VBTypeName(T.DeclaringType) & "." & T.Name
        If T.IsGenericType Then
            Name = Name.Substring(0, Name.IndexOf("`"c))
            Name &= "(Of " & String.Join(", ", T.GetGenericArguments().Select(Function(A) VBTypeName(A))) & ")"
        End If
        Return Name
    End Function
    ''' <summary>
    ''' An image of the image list, for ValueOf. Kept out of ValueOf, whose other handles then work
    ''' where WPF, which the image list's type needs, is missing.
    ''' </summary>
    Private Function SavedImage(ByVal Name As String) As Object
        Return savedImages(Name)
    End Function
End Module
