' Gives SmallBasic programs reflection access to the entry program's own non-public static fields
' and methods. Variables can be read and written by name, and subs can be called by name directly,
' on background threads, on timers, or through named events. The module constructor collects these
' names once, and every other member looks them up there. Eval rewrites a SmallBasic snippet into
' VB with regexes, splices it into a resource template with wrappers for each variable and sub,
' then compiles it in memory and runs it. Every background thread is kept in _Asyncs, and its
' index is the id that AsyncStop and AsyncIsRunning take.
Imports System.CodeDom.Compiler
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports ZENLANIX.MathFunctions
Imports Microsoft.SmallBasic.Library
Imports System.Console

<Microsoft.SmallBasic.Library.SmallBasicType()> _
Public Module SmallBasic
#Region "Delegate"
  ''' <summary>
  ''' Runs one callback on a worker thread. It waits, invokes the callback, and repeats Times times,
  ''' then clears its own slot in _Asyncs.
  ''' </summary>
  Class ThreadStart
    Public S As SmallBasicCallback
    Public TID As Integer
    Public TimeToWait As Integer = 0
    ''' <summary>
    ''' Any other negative value falls into the counted branch and runs zero times. For example, -2
    ''' loops from 0 to -3.
    ''' </summary>
    Public Times As Integer = 1 ' Repeat forever if -1

    Sub Start()
      Try
        If Times = -1 Then
          Dim t = TimeToWait
          Do
            System.Threading.Thread.Sleep(t)
            Dim Start = DateTime.Now
            S.Invoke()
            Dim Endtime = DateTime.Now
            ' Subtracting the callback's runtime keeps the gap between starts near TimeToWait.
            ' With a wait of 100 and a callback taking 30 ms, the next sleep is 70. A callback
            ' longer than the wait gives 0, which means no sleep.
            t = Math.Max(TimeToWait - CInt((Endtime - Start).TotalMilliseconds), 0)
          Loop While True
        ElseIf Times = 0 Then
          Exit Sub
        ElseIf Times = 1 Then
          System.Threading.Thread.Sleep(TimeToWait)
          S.Invoke()
        Else
          Dim t = TimeToWait
          For i = 0 To Times - 1
            System.Threading.Thread.Sleep(t)
            Dim Start = DateTime.Now
            S.Invoke()
            Dim Endtime = DateTime.Now
            t = Math.Max(TimeToWait - CInt((Endtime - Start).TotalMilliseconds), 0)
          Next
        End If
      Catch
      Finally
        ' The slot is set to Nothing rather than removed, so the indices of other ids stay valid.
        ' After that, AsyncStop and AsyncIsRunning on this id fall into their Catch blocks.
        SmallBasic._Asyncs(TID) = Nothing
      End Try
    End Sub
  End Class

#End Region

#Region "Variables"
  Friend Exe As Assembly
  Friend MainThread As System.Threading.Thread
  Friend MainModule As Type
  Friend ReadOnly Variables As New List(Of String)
  Friend ReadOnly Subs As New List(Of String)
  Friend BaseCode As String = ""
  Friend ReadOnly EndForPattern As New Regex("^\s*EndFor\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
  Friend ReadOnly EndIfPattern As New Regex("^\s*EndIf\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
  Friend ReadOnly EndWhilePattern As New Regex("^\s*EndWhile\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
  ''' <summary>
  ''' Captures the loop variable's name, which SB2VB then declares inline as Double. For example,
  ''' "For i = 1 To 10" becomes "For i as Double =  1 To 10".
  ''' </summary>
  Friend ReadOnly ForPattern As New Regex("^\s*For ([a-z0-9_]*)\s*=", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
  ' The CR of a CR LF line break stays out of the assigned value.
  Friend ReadOnly ArrayAssignmentPattern As New Regex("^\s*([a-z0-9_]*)\[(.*)]\s*=\s*(.*?)\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
  Friend ReadOnly ArrayReadPattern As New Regex("([a-z0-9_]*)\[(.*)]", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
  Private _ReferencedAssemblies As StringCollection
  Private ReadOnly _Asyncs As New List(Of Threading.Thread)
  ''' <summary>
  ''' Keys are lowercased names, which makes lookup by GetSubFromName case-insensitive.
  ''' </summary>
  Private ReadOnly _Subs As New Dictionary(Of String, MethodInfo)
  Friend CurrentEvent As String
  Friend ReadOnly Events As New Dictionary(Of String, List(Of SmallBasicCallback))
#End Region

  ''' <summary>
  ''' Runs once, before first use of the module. It fills Variables, Subs and _Subs from the entry
  ''' point's declaring type, and nothing adds to them later.
  ''' </summary>
  Sub New()
    Exe = Assembly.GetEntryAssembly()
    MainModule = Exe.EntryPoint.DeclaringType
    For Each f In MainModule.GetFields(BindingFlags.Static Or BindingFlags.NonPublic)
      Variables.Add(f.Name)
    Next
    For Each m In MainModule.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic)
      Subs.Add(m.Name)
      _Subs.Add(m.Name.ToLower(), m)
    Next
  End Sub

  ''' <summary>
  ''' The template is built on the first call and cached in BaseCode. That is consistent because
  ''' Variables and Subs never change after the constructor. The marker comment lines in the
  ''' resource are replaced by generated text, and each call substitutes only the code part.
  ''' </summary>
  Friend Function GetCode(ByVal SubCode As String) As String
    If (BaseCode = "") Then
      BaseCode = My.Resources.EvalCodeBase
      Dim VarB As New StringBuilder
      For Each Var In Variables
        VarB.Append(My.Resources.EvalCodeVariable.Replace("$NAME$", Var) + vbCrLf + vbCrLf)
      Next
      BaseCode = BaseCode.Replace("' Variables", VarB.ToString())

      Dim SubB As New StringBuilder()
      For Each Sub1 In Subs
        SubB.Append(My.Resources.EvalCodeSub.Replace("$NAME$", Sub1) + vbCrLf + vbCrLf)
      Next
      BaseCode = BaseCode.Replace("' Subs", SubB.ToString())
    End If

    Return BaseCode.Replace("' Code", SB2VB(SubCode))
  End Function

  ''' <summary>
  ''' Only whole lines holding EndFor, EndIf or EndWhile are rewritten, because the patterns are
  ''' anchored per line.
  ''' </summary>
  Friend Function SB2VB(ByVal SB As String) As String
    SB = EndForPattern.Replace(SB, "Next")
    SB = EndIfPattern.Replace(SB, "End If")
    SB = EndWhilePattern.Replace(SB, "End While")
    SB = ForPattern.Replace(SB, "For $1 as Double = ")
    ' Assignments are rewritten before reads, so the target is not turned into a GetArrayValue
    ' call. For example, "a[2] = 5" becomes "a = Primitive.SetArrayValue(5, a, 2)".
    SB = ArrayAssignmentPattern.Replace(SB, "$1 = Primitive.SetArrayValue($3, $1, $2)")
    ' The greedy index group reaches the last "]" on a line, so nesting unwraps from the outside
    ' in. For example, a[b[1]] first becomes Primitive.GetArrayValue(a, b[1]), and the next pass
    ' converts b[1]. Each pass removes brackets without adding any, so the loop ends.
    Do While ArrayReadPattern.IsMatch(SB)
      SB = ArrayReadPattern.Replace(SB, "Primitive.GetArrayValue($1, $2)")
    Loop
    Return SB
  End Function

  Public Function Eval(ByVal SmallBasicCode As Primitive) As Primitive
    Try
      Dim Code = GetCode(SmallBasicCode)
      Dim options As New CompilerParameters()
      options.GenerateExecutable = False
      options.GenerateInMemory = True
      options.IncludeDebugInformation = False
      AddAssemblies(options)

      Dim Provider As New VBCodeProvider()
      Dim results = Provider.CompileAssemblyFromSource(options, Code)
      Try
        ' This shows only the first compiler error. With no errors, the indexer throws and the
        ' empty Catch swallows it.
        MessageBox.Show(results.Errors(0).ToString)
      Catch

      End Try

      ' If compilation failed, reading CompiledAssembly throws, and the outer Catch shows the
      ' exception and returns "False".
      Dim EvalCodeBase = results.CompiledAssembly.CreateInstance("EvalCodeBase", True)
      ' The late-bound assignment hands the generated code the program's main module type before
      ' Main runs.
      EvalCodeBase.__MainModule = MainModule
      EvalCodeBase.Main()
      Return "True"
    Catch ex As Exception
      MessageBox.Show(ex.ToString())
      Return "False"
    End Try
  End Function

  Public Function MathEval(ByVal LineOfCode As Primitive) As Primitive
    Dim Math As New MathParser
    For Each Var In Variables
      Dim value = GetVariable(Var)
      ' Val reads the leading number of the text, so "12abc" gives 12 and non-numeric text gives
      ' 0.
      Math.Parameters.Add(Var, Val(value.ToString()))
    Next
    Return Math.Calculate(LineOfCode)
  End Function

  ''' <summary>
  ''' The first call builds the reference list from this library and from the entry assembly's
  ''' references, then caches it. Later calls only copy the cached locations.
  ''' </summary>
  Private Sub AddAssemblies(ByVal options As CompilerParameters)
    If _ReferencedAssemblies Is Nothing Then
      Dim ThisAssembly = Assembly.GetExecutingAssembly()
      options.ReferencedAssemblies.Add(ThisAssembly.Location)
      For Each Reference In ThisAssembly.GetReferencedAssemblies()
        Try
          Dim Location = Assembly.Load(Reference.FullName).Location
          ' References that fail to load are skipped. The Contains check keeps an assembly that
          ' both sides reference from being added twice.
          If Not options.ReferencedAssemblies.Contains(Location) Then options.ReferencedAssemblies.Add(Location)
        Catch
        End Try
      Next
      For Each Reference In Exe.GetReferencedAssemblies()
        Try
          Dim Location = Assembly.Load(Reference.FullName).Location
          If Not options.ReferencedAssemblies.Contains(Location) Then options.ReferencedAssemblies.Add(Location)
        Catch
        End Try
      Next
      _ReferencedAssemblies = options.ReferencedAssemblies
    Else
      For Each Location In _ReferencedAssemblies
        options.ReferencedAssemblies.Add(Location)
      Next
    End If
  End Sub

  Friend Function SetVariable(ByVal Name As Primitive, ByVal Value As Primitive) As Boolean
    ' Name matching ignores case. An unknown name makes GetField return Nothing, and the SetValue
    ' call then throws.
    MainModule.GetField(Name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase).SetValue(Nothing, Value)
  End Function

  Friend Function GetVariable(ByVal Name As Primitive) As Primitive
    Return MainModule.GetField(Name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase).GetValue(Nothing)
  End Function

#Region "Synchronous"
  Public Function [Call](ByVal SubName As Primitive) As Primitive
    ' Invoke passes no arguments, so only parameterless subs can be called this way.
    Return GetSubFromName(SubName).Invoke(Nothing, Nothing)
  End Function

  Public Function CallAndReturn(ByVal SubName As Primitive) As Primitive
    GetSubFromName(SubName).Invoke(Nothing, Nothing)
    ' The called sub is expected to push its result onto the "ReturnValue" stack, which is popped
    ' here.
    Return Stack.PopValue("ReturnValue")
  End Function
#End Region

#Region "Async"
  Public Function AsyncCall(ByVal SubName As Primitive) As Primitive
    ' The defaults of Times = 1 and TimeToWait = 0 give one immediate call.
    Dim ThreadStart As New ThreadStart
    ThreadStart.S = CreateDelegateForSub(SubName)
    Dim NewThread = New System.Threading.Thread(AddressOf ThreadStart.Start)
    ' The count is read before Add, under a lock against other threads' calls, so the returned id
    ' equals the thread's index in _Asyncs. Ids are never reused.
    Dim Index As Integer
    SyncLock _Asyncs
      Index = _Asyncs.Count
      ThreadStart.TID = Index
      _Asyncs.Add(NewThread)
    End SyncLock
    ' The thread starts only after it is registered, so its Finally block can find its slot.
    NewThread.Start()
    Return Index
  End Function

  Sub AsyncStop(ByVal TID As Primitive)
    Try
      ' A bad id or a slot already cleared throws, and the empty Catch ignores it.
      _Asyncs(TID).Abort()
    Catch ex As Exception

    End Try
  End Sub

  Public Sub AsyncStopAll()
    Try
      ' Holding the lock keeps new threads from being added while the loop runs over every id.
      SyncLock _Asyncs
        For i = 0 To _Asyncs.Count - 1
          AsyncStop(i)
        Next
      End SyncLock
    Catch ex As Exception

    End Try
  End Sub

  Function AsyncIsRunning(ByVal TID As Primitive) As Primitive
    Try
      ' An out-of-range id or a cleared slot lands in the Catch block and reports "False".
      Return _Asyncs(TID).IsAlive
    Catch
      Return "False"
    End Try
  End Function
#End Region

#Region "Timers"
  Public Function SetTimeout(ByVal SubName As Primitive, ByVal Time As Primitive) As Primitive
    Dim ThreadStart As New ThreadStart
    ThreadStart.S = CreateDelegateForSub(SubName)
    ' The thread sleeps Time milliseconds and then calls the sub once.
    ThreadStart.Times = 1
    ThreadStart.TimeToWait = Time
    Dim NewThread = New System.Threading.Thread(AddressOf ThreadStart.Start)
    Dim Index As Integer
    SyncLock _Asyncs
      Index = _Asyncs.Count
      ThreadStart.TID = Index
      _Asyncs.Add(NewThread)
    End SyncLock
    NewThread.Start()
    Return Index
  End Function

  Public Function SetInterval(ByVal SubName As Primitive, ByVal Time As Primitive, ByVal MaxIteration As Primitive) As Primitive
    Dim ThreadStart As New ThreadStart
    ThreadStart.S = CreateDelegateForSub(SubName)
    ' A value of -1 repeats forever. For example, SetInterval("Tick", 500, 3) starts Tick at about
    ' 500, 1000 and 1500 ms.
    ThreadStart.Times = MaxIteration
    ThreadStart.TimeToWait = Time
    Dim NewThread = New System.Threading.Thread(AddressOf ThreadStart.Start)
    Dim Index As Integer
    SyncLock _Asyncs
      Index = _Asyncs.Count
      ThreadStart.TID = Index
      _Asyncs.Add(NewThread)
    End SyncLock
    NewThread.Start()
    Return Index
  End Function

  ''' <summary>
  ''' Works the same as SetInterval but takes an existing delegate instead of a sub name.
  ''' </summary>
  Friend Function SetIntervalForDelegate(ByVal Del As SmallBasicCallback, ByVal Time As Primitive, ByVal MaxIteration As Primitive) As Primitive
    Dim ThreadStart As New ThreadStart
    ThreadStart.S = Del
    ThreadStart.Times = MaxIteration
    ThreadStart.TimeToWait = Time
    Dim NewThread = New System.Threading.Thread(AddressOf ThreadStart.Start)
    Dim Index As Integer
    SyncLock _Asyncs
      Index = _Asyncs.Count
      ThreadStart.TID = Index
      _Asyncs.Add(NewThread)
    End SyncLock
    NewThread.Start()
    Return Index
  End Function
#End Region

#Region "Events"
  Friend Function GetSubFromName(ByVal SubName As Primitive) As MethodInfo
    ' An unknown name throws at the lookup, and the code resumes past it, so the function returns
    ' Nothing.
    On Error Resume Next
    Dim s = SubName.ToString.ToLower()
    Return _Subs(s)
  End Function

  Friend Function CreateDelegateForSub(ByVal SubName As Primitive) As SmallBasicCallback
    ' The sub must be parameterless to bind to SmallBasicCallback. A Nothing method from an
    ' unknown name makes CreateDelegate throw.
    Return DirectCast([Delegate].CreateDelegate(GetType(SmallBasicCallback), GetSubFromName(SubName)), SmallBasicCallback)
  End Function

  Public Sub CreateEvent(ByVal EventName As Primitive)
    ' Creating an event is idempotent, so existing handlers survive a repeated call.
    If Not Events.ContainsKey(EventName) Then
      Events.Add(EventName, New List(Of SmallBasicCallback))
    End If
  End Sub

  Public Function RegisterSubToEvent(ByVal EventName As Primitive, ByVal SubName As Primitive) As Primitive
    Try
      ' An unknown event name throws and yields "False". The same sub can be registered twice, and
      ' it then runs twice.
      Events(EventName).Add(CreateDelegateForSub(SubName))
      Return "True"
    Catch ex As Exception
      Return "False"
    End Try
  End Function

  Public Function UnRegisterSubToEvent(ByVal EventName As Primitive, ByVal SubName As Primitive) As Primitive
    Try
      Dim Name = CStr(SubName)
      Dim Match As SmallBasicCallback = Nothing
      Dim Handlers = Events(EventName)
      For Each Handler In Handlers
        ' The comparison is case-sensitive against the method's real name. Only the first match is
        ' removed. When nothing matches, Remove gets Nothing, and "True" is still returned.
        If Handler.Method.Name = Name Then
          Match = Handler : Exit For
        End If
      Next
      Handlers.Remove(Match)
      Return "True"
    Catch ex As Exception
      Return "False"
    End Try
  End Function

  Public Sub [RaiseEvent](ByVal EventName As Primitive)
    ' Handlers run in registration order on the caller's thread. An unknown event name throws to
    ' the caller.
    Events(EventName).ForEach(Sub(D As SmallBasicCallback)
                                D.DynamicInvoke()
                              End Sub
    )
  End Sub

  Public Function GetAllSubs() As Primitive
    Return Interop.ConvertNativeArrayInternal(Subs, False)
  End Function

  Public Function GetAllVariables() As Primitive
    Return Interop.ConvertNativeArrayInternal(Variables, False)
  End Function
#End Region

  Public Function ATan(ByVal Tan As Primitive) As Primitive
    On Error Resume Next
    ' If the argument fails to convert, On Error Resume Next continues to the Return 0 below.
    Return System.Math.Atan(Tan)
    Return 0
  End Function

  Public Function ATan2(ByVal Dy As Primitive, ByVal Dx As Primitive) As Primitive
    On Error Resume Next
    Return System.Math.Atan2(Dy, Dx)
    Return 0
  End Function

  Public Function IsNumber(ByVal Variable As Primitive) As Primitive
    ' A value counts as a number only if its text survives arithmetic unchanged. "5" stays "5",
    ' but "05" becomes "5" and fails the test.
    If (Variable - 0).ToString() = Variable.ToString() Then Return "True"
    Return "False"
  End Function

  Public Function TextWindow_ReadKey() As Primitive
    ' This blocks until a key is pressed. Passing True keeps the key from being echoed, and the
    ' result is the ConsoleKey name, such as "Enter".
    Return ReadKey(True).Key.ToString
  End Function
End Module
