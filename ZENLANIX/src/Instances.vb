' Lets a Small Basic program start copies of itself as separate processes and reach into one
' another's subs, variables, arrays, events and code over pairs of named pipes. Add launches the
' entry executable with /main and /pid arguments. In the child, MainSub reads those arguments and
' starts WaitForParent, which opens the same reader and writer threads toward the parent. Each
' process serves an incoming server pipe in OpenPipeReader and stores its outgoing client pipe in
' Pipes, keyed by the peer's process id. A request is one line with a six-character command prefix
' and gets one reply line; line breaks inside it travel as an escape marker. An instance value of
' -1 means the local process.
Imports System.IO.Pipes
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.SmallBasic.Library

<SmallBasicType()> _
Public Module Instances
	''' <summary>
	''' Parent's process id, filled from /pid only in a child; it stays 0 in the main process.
	''' </summary>
	Friend MainPID As Integer = 0
	Private ThisProcess As Process = Process.GetCurrentProcess
	Private ThisProcessID As Integer = ThisProcess.Id

	''' <summary>
	''' The writer autoflushes, so a request line reaches the peer as soon as SendMessage writes it.
	''' </summary>
	Friend Class PipeWrapper
		Public Pipe As PipeStream
		Public Reader As IO.StreamReader
		Public Writer As IO.StreamWriter

		Public Sub New(ByVal PipeStream As PipeStream)
			Pipe = PipeStream
			Reader = New IO.StreamReader(Pipe)
			Writer = New IO.StreamWriter(Pipe) With {.AutoFlush = True}
		End Sub
	End Class
	''' <summary>
	''' Filled by OpenPipeWriter and emptied for a peer by OpenPipeReader once that peer exits.
	''' </summary>
	Friend Pipes As New Dictionary(Of Integer, PipeWrapper)
	Public Sub MainSub(DefaultSub As Primitive)
		Try
			Debug.Log(1)
			Dim MyCmd As String = Command()
			' Splitting at the first colon turns "/main:Worker" into key "main" with value
			' "Worker". A token without a colon gets an empty value, and a repeated key throws in
			' Add and is skipped, so its first value is kept.
			Dim MyCmdSplit As String() = MyCmd.Split(" ")
			Dim CmdArgs As New Dictionary(Of String, String)
			For Each arg As String In MyCmdSplit
				Try
					Dim kv = arg.Split({":"c}, 2)
					If kv.Length = 2 Then
						CmdArgs.Add(kv(0).TrimStart("/", "-").ToLower, kv(1))
					Else
						CmdArgs.Add(kv(0).TrimStart("/", "-").ToLower, "")
					End If
				Catch
				End Try
			Next

			Debug.Log(2)
			' The pid text is converted into MainPID, and its presence alone marks this process as
			' a child.
			If CmdArgs.TryGetValue("pid", MainPID) Then
				_IsMainInstance = False
				Call New Threading.Thread(AddressOf WaitForParent).Start
			Else
				_IsMainInstance = True
			End If

			Debug.Log(3)
			If Not _IsMainInstance Then
				' The child holds back its starting sub until its pipe to the parent is
				' registered, so that sub can use MainInstance straight away.
				While Pipes.Count = 0
					Threading.Thread.Sleep(333)
				End While
			End If

			Debug.Log(4)
			Dim MainSubName As String = ""
			' /main chooses the sub to run; without it the program's DefaultSub runs.
			If CmdArgs.TryGetValue("main", MainSubName) Then
				SmallBasic.Call(MainSubName)
			Else
				SmallBasic.Call(DefaultSub)
			End If
		Catch ex As Exception
			MessageBox.Show(ex.ToString)
		End Try
	End Sub

	Public ReadOnly Property IsMainInstance() As Primitive
		Get
			Return _IsMainInstance
		End Get
	End Property

	Friend _IsMainInstance As Boolean = True

	''' <summary>
	''' Returning -1 in the main process makes the result usable with CallSub and the other members,
	''' which treat -1 as local.
	''' </summary>
	Public ReadOnly Property MainInstance() As Primitive
		Get
			If IsMainInstance Then
				Return -1
			End If
			Return MainPID
		End Get
	End Property

	Public Sub CallSub(Instance As Primitive, SubName As Primitive)
		' Errors here are ignored; a remote call still waits for the peer's empty reply line.
		On Error Resume Next
		If Instance = -1 Then
			SmallBasic.AsyncCall(SubName)
		Else
			SendMessage(Val(Instance.ToString), String.Concat("CALL+:", SubName.ToString))
		End If
	End Sub
	Public Function GetVariable(Instance As Primitive, VariableName As Primitive) As Primitive
		If Instance = -1 Then
			Return SmallBasic.GetVariable(VariableName)
		Else
			Return SendMessage(Val(Instance.ToString), String.Concat("GET++:", VariableName.ToString))
		End If
	End Function
	Public Sub SetVariable(Instance As Primitive, VariableName As Primitive, Value As Primitive)
		If Instance = -1 Then
			SmallBasic.SetVariable(VariableName, Value)
		Else
			' The reader splits on the first comma only, so "SET++:x,1,2" sets x to "1,2".
			SendMessage(Val(Instance.ToString), String.Concat("SET++:", VariableName.ToString, ",", Value.ToString))
		End If
	End Sub

	<HideFromIntellisense()>
	Public Sub SetArrayItem(Instance As Primitive, ArrayName As Primitive, Index As Primitive, Value As Primitive)

		If Instance = -1 Then
			Array.SetValue(ArrayName, Index, Value)
		Else
			' The reader splits into at most three parts: name, index, then value, which keeps any
			' further commas.
			SendMessage(Val(Instance.ToString), String.Concat("SETA+:", ArrayName.ToString, ",", _
														Index.ToString, ",", Value.ToString))
		End If
	End Sub
	<HideFromIntellisense()>
	Public Function GetArrayItem(Instance As Primitive, ArrayName As Primitive, Index As Primitive) As Primitive
		If Instance = -1 Then
			Return Array.GetValue(ArrayName, Index)
		Else
			Return SendMessage(Val(Instance.ToString), String.Concat("GETA+:", ArrayName.ToString, ",", Index.ToString))
		End If
	End Function
	<HideFromIntellisense()>
	Public Function GetArrayLength(Instance As Primitive, ArrayName As Primitive) As Primitive
		If Instance = -1 Then
			Return Array.GetItemCount(ArrayName)
		Else
			Return SendMessage(Val(Instance.ToString), String.Concat("COUNT:", ArrayName.ToString))
		End If
	End Function
	Public Sub [RaiseEvent](Instance As Primitive, EventName As Primitive)
		If Instance = -1 Then
			SmallBasic.RaiseEvent(EventName)
		Else
			SendMessage(Val(Instance.ToString), String.Concat("RAISE:", EventName.ToString))
		End If
	End Sub
	Public Sub EvalCode(Instance As Primitive, Code As Primitive)
		If Instance = -1 Then
			SmallBasic.Eval(Code)
		Else
			SendMessage(Val(Instance.ToString), String.Concat("EVAL+:", Code.ToString))
		End If
	End Sub
	''' <summary>
	''' For example, Add("Worker", ...) in process 4321 runs the same executable with "/main:Worker
	''' /pid:4321" and returns the child's process id.
	''' </summary>
	Public Function Add(MainSub As Primitive, ArgsArrayName As Primitive) As Primitive
		Debug.Log(5)
		Dim Proc As Process = New Process
		Dim MyInfo As ProcessStartInfo = New ProcessStartInfo With {
			.FileName = System.Reflection.Assembly.GetEntryAssembly().Location,
			.Arguments = "/main:" & MainSub.ToString & " /pid:" & ThisProcessID
		}
		Proc.StartInfo = MyInfo

		Dim ChildID As Integer

		Debug.Log(6)
		Proc.Start()
		Debug.Log(7)
		' Proc.Id throws until the process is associated, so it is polled.
		Do While ChildID = 0
			Try
				ChildID = Proc.Id
			Catch

				Threading.Thread.Sleep(333)
			End Try
		Loop
		Debug.Log(8)
		' Each direction runs on its own thread because WaitForConnection and Connect block until
		' the peer's counterpart exists.
		Call New Threading.Thread(AddressOf OpenPipeReader).Start(Proc)
		Debug.Log(9)
		Call New Threading.Thread(AddressOf OpenPipeWriter).Start(Proc)
		Debug.Log(10)

		' The id is returned only once the outgoing pipe is registered, so SendMessage can use it
		' immediately.
		While Not Pipes.ContainsKey(ChildID)
			Threading.Thread.Sleep(333)
		End While

		Return ChildID
	End Function

	Friend Sub OpenPipeReader(ToProcess As Process)
		Try
			Debug.Log(11)
			Threading.Thread.Sleep(1000)
			Debug.Log(12)
			Do While True
				Try
					Call ToProcess.Id.ToString
					Exit Do
				Catch ex As Exception
					Threading.Thread.Sleep(333)
				End Try
			Loop
			Debug.Log(13)
			' With parent 100 and child 200, the parent serves PipeFrom200To100, which is the
			' exact name the child's OpenPipeWriter connects to, and the reverse holds for the
			' other direction.
			Dim MainPipeName As String = "PipeFrom" & ToProcess.Id & "To" & ThisProcessID
			Dim Pipe As New NamedPipeServerStream(MainPipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte,
												  PipeOptions.None, 0, 0, CreateOwnerPipeSecurity())
			Pipe.WaitForConnection()
			Dim Reader As New IO.StreamReader(Pipe)
			Dim Writer As New IO.StreamWriter(Pipe) With {.AutoFlush = True}
			Debug.Log(14)
			While Not ToProcess.HasExited
				' Every request must get exactly one reply line, because SendMessage blocks until
				' it reads one; Replied records that the reply was sent so the handler below does
				' not send a second.
				Dim Replied = False
				Try
					Dim Line As String = Reader.ReadLine
					' ReadLine gives Nothing at end of stream; the loop then checks HasExited
					' again.
					If Line Is Nothing Then
						Continue While
					End If
					Line = Line.Replace("%START%13%10%END", vbCrLf)
					' A line shorter than six characters throws here, and the handler below still
					' sends the empty reply.
					Dim cmd As String = Line.Substring(0, 6)
					Select Case cmd
						Case "CALL+:"
							Call SmallBasic.AsyncCall(Line.Substring(6))
							Call Writer.WriteLine()
							Replied = True
						Case "EVAL+:"
							Try
								Call SmallBasic.Eval(Line.Substring(6))
							Catch
							End Try
							Call Writer.WriteLine()
							Replied = True
						Case "GET++:"
							' Line breaks in the value are escaped so a multi-line value fits on
							' one reply line.
							Call Writer.WriteLine(SmallBasic.GetVariable(Line.Substring(6)).ToString.Replace(vbCrLf, "%START%13%10%END"))
						Case "SET++:"
							Dim Parts = Line.Substring(6).Split({","c}, 2)
							Call SmallBasic.SetVariable(Parts(0), Parts(1))
							Call Writer.WriteLine()
							Replied = True
						Case "SETA+:"
							Dim Parts = Line.Substring(6).Split({","c}, 3)
							Call Array.SetValue(Parts(0), Parts(1), Parts(2))
							Call Writer.WriteLine()
							Replied = True
						Case "GETA+:"
							Dim Parts = Line.Substring(6).Split({","c}, 2)
							Call Writer.WriteLine(Array.GetValue(Parts(0), Parts(1)).ToString.Replace(vbCrLf, "%START%13%10%END"))
							Replied = True
						Case "COUNT:"
							Dim ArrayName = Line.Substring(6)
							Call Writer.WriteLine(Array.GetItemCount(ArrayName).ToString)
							Replied = True
						Case "RAISE:"
							Dim EventName = Line.Substring(6)
							Call SmallBasic.RaiseEvent(EventName)
							Call Writer.WriteLine()
							Replied = True
						Case Else
							Call Writer.WriteLine()
							Replied = True
					End Select

				Catch ex As Exception
					If Not Replied Then
						Try
							Call Writer.WriteLine()
						Catch

						End Try
					End If
				End Try


			End While
			' The peer has exited: its pipes are closed and its entry dropped.
			Pipe.Dispose()
			SyncLock Pipes
				' The outgoing client pipe to the same peer is disposed as well.
				Pipes(ToProcess.Id).Pipe.Dispose()
				Pipes.Remove(ToProcess.Id)
			End SyncLock

		Catch

		End Try
	End Sub

	Private Function CreateOwnerPipeSecurity() As PipeSecurity
		' The current Windows user becomes the owner and gets the only access rule, full control.
		Dim Security As New PipeSecurity()
		Dim Owner As SecurityIdentifier = WindowsIdentity.GetCurrent().User
		Security.SetOwner(Owner)
		Security.AddAccessRule(New PipeAccessRule(Owner, PipeAccessRights.FullControl, AccessControlType.Allow))
		Return Security
	End Function

	Friend Sub OpenPipeWriter(ToProcess As Process)
		Debug.Log(15)
		Do
			Try
				Call ToProcess.Id.ToString
				Exit Do
			Catch ex As Exception
				Threading.Thread.Sleep(333)
			End Try
		Loop
		Debug.Log(16)
		Dim ToPipeName As String = "PipeFrom" & ThisProcessID & "To" & ToProcess.Id
		Dim ToPipe As New NamedPipeClientStream(ToPipeName)
		' The peer's server pipe may not exist yet, so short connect attempts are repeated and
		' their timeouts are swallowed.
		Do Until ToPipe.IsConnected
			Debug.Log(16.01)
			Threading.Thread.Sleep(75)
			Try
				ToPipe.Connect(125)
			Catch
			End Try
		Loop
		Debug.Log(16.1)
		Dim Wrapper As New PipeWrapper(ToPipe)
		' Keyed by the peer's process id, which is the instance value callers pass. Writer threads
		' of several instances may add at once.
		SyncLock Pipes
			Pipes.Add(ToProcess.Id, Wrapper)
		End SyncLock
		Debug.Log(16.2)
	End Sub
	Friend Function SendMessage(ToProcessID As Integer, Message As String) As String
		' An id with no registered pipe throws here.
		Dim Wrapper = Pipes(ToProcessID)
		Call Wrapper.Writer.WriteLine(Message.Replace(vbCrLf, "%START%13%10%END"))
		' Blocks until the peer writes its one reply line; commands with no result return an empty
		' string.
		Return Wrapper.Reader.ReadLine.Replace("%START%13%10%END", vbCrLf)
	End Function
	Private Sub WaitForParent()
		Debug.Log(17)
		Dim Parent As Process = Process.GetProcessById(MainPID)
		Debug.Log(18)
		Call New Threading.Thread(AddressOf OpenPipeReader).Start(Parent)
		Debug.Log(19)
		Call New Threading.Thread(AddressOf OpenPipeWriter).Start(Parent)
		Debug.Log(20)
		' The parent is polled once a second, and the child program ends when it exits.
		While Not Parent.HasExited
			Threading.Thread.Sleep(1000)
		End While

		Program.End()

	End Sub

End Module
