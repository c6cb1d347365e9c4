Imports System.Linq.Expressions
Imports System.Reflection

<Microsoft.SmallBasic.Library.SmallBasicType>
Partial Public Module Interop
    Friend _LastHandle As UInt32 = 0
    Private _LastHandleLocking As New Object
    ''' <summary>
    ''' Interop objects dictionnary
    ''' </summary>
    Friend _Dic As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Create a new unused Handle
    ''' </summary>
    Friend Function CreateHandle() As Microsoft.SmallBasic.Library.Primitive
        ' The lock keeps concurrent callers from getting the same number. The counter only grows,
        ' so a released number is never issued again.
        SyncLock _LastHandleLocking
            _LastHandle += 1
            Return "OBJ://" & _LastHandle
        End SyncLock
    End Function

    ''' <summary>
    ''' Small Basic's Primitive type
    ''' </summary>
    Private PrimitiveType As Type = GetType(Microsoft.SmallBasic.Library.Primitive)

    ''' <summary>
    ''' Create a new "Interop" for a given object
    ''' </summary>
    Friend Function CreateHandleFor(ByVal Obj) As Microsoft.SmallBasic.Library.Primitive
        ' An object already in the registry gets its existing key back, so one instance never
        ' holds two OBJ handles. The counter's lock also keeps other threads out of _Dic meanwhile.
        SyncLock _LastHandleLocking
            Dim Existing = DicContainsValue(_Dic, Obj)
            If Existing.Value Then Return Existing.Key
            Select Case Obj.GetType.FullName
                Case GetType(String).FullName
                    Return "STR://" & Obj.ToString
                Case GetType(Integer).FullName, GetType(Int16).FullName
                    Return "INT://" & Obj.ToString
                Case GetType(Single).FullName, GetType(Double).FullName
                    Return "DBL://" & Obj.ToString
                Case GetType(Boolean).FullName
                    Return "BOO://" & Obj.ToString
            End Select

            Dim Handle As Microsoft.SmallBasic.Library.Primitive = CreateHandle()
            _Dic(Handle) = Obj
            Return Handle
        End SyncLock
    End Function

    ''' <summary>
    ''' Evalutate the value of the current Dic
    ''' </summary>
    Friend Function ValueOf(ByVal H As Microsoft.SmallBasic.Library.Primitive) As Object
        ' Any failure below, such as an unknown OBJ handle or unparsable INT text, jumps to label
        ' 1 and yields Nothing instead of an error.
        On Error GoTo 1

        Dim value As String = H.ToString()
        ' The full handle, prefix included, is the _Dic key.
        If value.StartsWith("OBJ://") Then
            SyncLock _LastHandleLocking
                Return _Dic(H)
            End SyncLock
        End If
        If value.StartsWith("IMG://") Then
            Return SavedImage(value.Substring(6))
        End If
        If value.StartsWith("STR://") Then
            Return value.Substring(6)
        End If
        If value.StartsWith("INT://") Then
            Return CInt(value.Substring(6))
        End If
        If value.StartsWith("DBL://") Then
            Return CDbl(value.Substring(6))
        End If
        If value.StartsWith("BOO://") Then
            Return CBool(value.Substring(6))
        End If
        If value.StartsWith("XML://") Then
            Return Xml.GetNode(H)
        End If
        ' Unprefixed text is read as a script literal, and "True", "False" and "Nothing" are
        ' matched before any numeric check.
        If value = "True" Then
            Return True
        ElseIf value = "False" Then
            Return False
        ElseIf value = "Nothing" Then
            Return Nothing
        End If

        ' Numeric text is accepted only if Val's result prints back as exactly the same text. "12"
        ' gives Integer 12 and "2.5" gives Double 2.5, while "007" or "12abc" stay strings. Val
        ' reads only a period as the decimal point but Double.ToString uses the current culture,
        ' so under a comma culture "2.5" stays a string.
        Dim TryVal As Double = Val(value)
        If TryVal.ToString = value Then
            TryVal = Val(value)
            ' Whole numbers within Integer range come back as Integer; one outside it, such as
            ' 3000000000, stays a Double.
            If TryVal >= Integer.MinValue AndAlso TryVal <= Integer.MaxValue AndAlso CInt(TryVal) = TryVal Then Return CInt(TryVal)
            Return TryVal
        End If

        Return value


1:
        Return Nothing
    End Function


    ''' <summary>
    ''' Get the dictonnary of the array having the given handle
    ''' </summary>
    Friend Function GetDictionnaryFromPrimitive(ByVal Array As Microsoft.SmallBasic.Library.Primitive) As Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)

        ' Reads the non-public _arrayMap field of the Primitive by reflection, so this depends on
        ' the Small Basic library's internal layout.
        Return PrimitiveType.GetField("_arrayMap", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Array)
    End Function


    ''' <summary>
    ''' Get an VB array from the Given SmallBasic Array 
    ''' </summary>
    ''' <param name="Array">Small Basic Array Primitive</param>
    Friend Function GetArrayFromPrimitive(ByVal Array As Microsoft.SmallBasic.Library.Primitive) As Object()
        ' Elements are read at keys 0 to count-1, so argument arrays must be keyed from 0. An
        ' array with no items gives a zero-length array, which selects parameterless members
        ' below.
        Dim count As Integer = Microsoft.SmallBasic.Library.Array.GetItemCount(Array)
        Dim O(count - 1) As Object

        For i = 0 To count - 1
            O(i) = ValueOf(Microsoft.SmallBasic.Library.Primitive.GetArrayValue(Array, i))
        Next
        Return O
    End Function

    ''' <summary>
    ''' Get a List of Pts from a PrimitiveArray containing id/X/id Y
    ''' </summary>
    Friend Function GetPtsFromPrimitve(ByVal PointsArray As Microsoft.SmallBasic.Library.Primitive) As List(Of System.Drawing.PointF)
        Dim dic = GetDictionnaryFromPrimitive(PointsArray)
        Dim Result As New List(Of System.Drawing.PointF)
        ' Reads points at keys 0, 1, 2 and so on, and stops at the first missing key or the first
        ' element without an X value, at most 32768 points. A missing Y reads as 0, so
        ' {0:{X:1,Y:2},1:{X:3}} gives (1,2) and (3,0).
        For i = 0 To 32767

            If dic.ContainsKey(i) Then
                Dim Element = dic(i)
                Dim Coordinates = GetDictionnaryFromPrimitive(Element)
                Dim ElX As Microsoft.SmallBasic.Library.Primitive = ""
                Dim ElY As Microsoft.SmallBasic.Library.Primitive = ""
                Coordinates.TryGetValue("X", ElX)
                Coordinates.TryGetValue("Y", ElY)

                If ElX.ToString <> "" Then
                    Result.Add(New Drawing.PointF(Val(ElX.ToString), Val(ElY.ToString)))
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Get an VB array from the Given SmallBasicArray 
    ''' </summary>
    ''' <param name="ArrayName">Array name</param>
    Friend Function _GetArray(ByVal ArrayName As Microsoft.SmallBasic.Library.Primitive) As Object()
        Dim count As Integer = Microsoft.SmallBasic.Library.Array.GetItemCount(ArrayName)
        Dim O(count - 1) As Object
        For i = 0 To count - 1
            O(i) = ValueOf(Microsoft.SmallBasic.Library.Array.GetValue(ArrayName, CType(i, Microsoft.SmallBasic.Library.Primitive)))
        Next
        Return O
    End Function

    Friend Function _GetDictionnary(ByVal ArrayName As Microsoft.SmallBasic.Library.Primitive) As Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)
        Try
            ' The static _arrayMap of Library.Array holds every named array. An unknown name makes
            ' this return Nothing.
            Return CType(GetType(Microsoft.SmallBasic.Library.Array).GetField("_arrayMap", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)))(ArrayName)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Sub _SetDictionnary(ByVal ArrayName As Microsoft.SmallBasic.Library.Primitive, ByVal Value As Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive))
        Try


            Dim Arr As Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)) = CType(GetType(Microsoft.SmallBasic.Library.Array).GetField("_arrayMap", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)))
            ' The whole map for the name is replaced or added. Any failure is swallowed and
            ' nothing changes.
            If Arr.ContainsKey(ArrayName) Then
                Arr(ArrayName) = Value
            Else
                Arr.Add(ArrayName, Value)
            End If
        Catch

        End Try
    End Sub

#Region "Interop"
    ''' <summary>
    ''' Get the Amount of actually stored interop objects
    ''' </summary>
    Public ReadOnly Property InteropObjectsAmount() As Microsoft.SmallBasic.Library.Primitive
        Get
            ' Counts only OBJ handles; STR, INT, DBL and BOO handles live only in their text.
            Return _Dic.Count
        End Get
    End Property


    ''' <summary>
    ''' Release the given object
    ''' </summary>
    Public Sub ReleaseObject(ByVal H As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next
        ' Removing drops only the registry's reference, and an unknown handle is ignored. If the
        ' object is wrapped again, it gets a new number.
        SyncLock _LastHandleLocking
            _Dic.Remove(H)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Release all Objets
    ''' </summary>
    Public Sub ReleaseAllObjects()
        On Error Resume Next
        ' Clears every OBJ handle but not the counter, so later handles keep counting upward.
        SyncLock _LastHandleLocking
            _Dic.Clear()
        End SyncLock
    End Sub


    ''' <summary>
    ''' Create A New Object of the corresponding tyôe
    ''' </summary>
    ''' <param name="ArgsArray">Array of arguments</param>
    Public Function CreateObject(ByVal TypeName As Microsoft.SmallBasic.Library.Primitive, ByVal ArgsArray As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim Args = GetArrayFromPrimitive(ArgsArray)
            ' The constructor is chosen from the runtime types of the arguments. Any failure,
            ' including an unknown type, is swallowed and no handle is returned.
            Dim O = Activator.CreateInstance(GetTypeByName(TypeName), Args)
            Return CreateHandleFor(O)
        Catch

        End Try
    End Function

#End Region
#Region "Call Sub/Properties"
    ''' <summary>
    ''' Call a sub in a given interop object
    ''' </summary>
    ''' <param name="H">Object handle</param>
    ''' <param name="SubName">Sub Name</param>
    ''' <param name="ArgsArray">Array of arguments to pass to the usb</param>
    Public Function CallSub(ByVal H As Microsoft.SmallBasic.Library.Primitive, ByVal SubName As Microsoft.SmallBasic.Library.Primitive, ByVal ArgsArray As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try

            Dim O = ValueOf(H)
            Dim Cl = O.GetType

            Dim Args As Object() = GetArrayFromPrimitive(ArgsArray)
            ' A Nothing argument has no runtime type, so Object stands in for it when matching
            ' overloads.
            Dim ArgsTypes(Args.Length - 1) As Type
            For i = 0 To Args.Length - 1
                Try
                    ArgsTypes(i) = Args(i).GetType
                Catch
                    ArgsTypes(i) = GetType(Object)
                End Try
            Next
            Dim m As System.Reflection.MethodInfo = Cl.GetMethod(SubName, ArgsTypes)

            Dim v = m.Invoke(O, Args)

            Return CreateHandleFor(v)
        Catch
        End Try
    End Function


    ''' <summary>
    ''' Get a type by his "Assembly Qualified Name", or by his name in one of the referenced assemblies.
    ''' </summary>
    Friend Function GetTypeByName(ByVal TypeName As Microsoft.SmallBasic.Library.Primitive) As Type
        Try
#Region "Global"
            ' First tries the name as given, ignoring case. It then appends each assembly
            ' referenced by this one, so a plain full type name resolves when its assembly is
            ' referenced. If every attempt fails, the exception reaches the caller.
            Return Type.GetType(TypeName, True, True)
#End Region
        Catch

        End Try
#Region "Default ZENLANIX"
        For Each asmn In System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies
            Try

#Region "Global"
                Return Type.GetType(TypeName.ToString & "," & asmn.FullName, True, True)
#End Region
            Catch ex As Exception

            End Try
        Next
        Throw New Exception("Type non trouvé")
#End Region
    End Function

    ''' <summary>
    ''' Call a shared subroutine
    ''' </summary>
    ''' <param name="TypeName">Assembly qualified name of the type containing the shared sub</param>
    ''' <param name="SubName">Shared sub name</param>
    ''' <param name="ArgsArray">Array of arguments</param>
    Public Function CallSharedSub(ByVal TypeName As Microsoft.SmallBasic.Library.Primitive, ByVal SubName As Microsoft.SmallBasic.Library.Primitive, ByVal ArgsArray As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        ' LineNo records the last step reached and titles the error box. 0 means the type lookup
        ' failed, 1 the argument conversion, 3 the method lookup, and 4 a missing method or the
        ' call itself. Unlike the other members, failures here show a message box.
        Dim LineNo As Integer = 0
        Try
            Dim T As Type = GetTypeByName(TypeName)
            LineNo = 1
            Dim Args As Object() = GetArrayFromPrimitive(ArgsArray)
            LineNo = 2
            Dim ArgsTypes(Args.Length - 1) As Type
            For i = 0 To Args.Length - 1
                Try
                    ArgsTypes(i) = Args(i).GetType
                Catch
                    ArgsTypes(i) = GetType(Object)
                End Try
            Next
            LineNo = 3
            Dim M As System.Reflection.MethodInfo = T.GetMethod(SubName, Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, ArgsTypes, Nothing)
            LineNo = 4
            Dim V = M.Invoke(Nothing, Args)
            Return CreateHandleFor(V)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error on line : " & LineNo)
        End Try
    End Function

    ''' <summary>
    ''' Get a public property value of a given object
    ''' </summary>
    ''' <param name="H">Interop Object Handle</param>
    ''' <param name="PropertyName">Property Name</param>
    Public Function GetPropertyValue(ByVal H As Microsoft.SmallBasic.Library.Primitive, ByVal PropertyName As Microsoft.SmallBasic.Library.Primitive, ByVal ArgsArray As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try


            Dim O = ValueOf(H)
            Dim T = O.GetType
            Dim Args = GetArrayFromPrimitive(ArgsArray)
            Dim Types(Args.Length - 1) As System.Type
            For i = 0 To Args.Length - 1
                Try
                    Types(i) = Args(i).GetType
                Catch
                    Types(i) = GetType(Object)
                End Try
            Next
            Try
                ' An indexed property is tried first with the given arguments. If none matches, P
                ' is Nothing, and the throw falls through to a public field of the same name,
                ' which ignores the arguments. If both fail, Nothing is returned.
                Dim P = T.GetProperty(PropertyName, Types)
                Return CreateHandleFor(P.GetValue(O, Args))
            Catch
                Try
                    Dim F = T.GetField(PropertyName)
                    Return CreateHandleFor(F.GetValue(O))
                Catch ex As Exception
                    Return Nothing
                End Try

            End Try
        Catch
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Set the value of the public property of a given interop object
    ''' </summary>
    Public Function SetPropertyValue(ByVal H As Microsoft.SmallBasic.Library.Primitive, ByVal PropertyName As Microsoft.SmallBasic.Library.Primitive, ByVal NewValueH As Microsoft.SmallBasic.Library.Primitive, ByVal ArgsArray As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try


            Dim O = ValueOf(H)
            Dim T = O.GetType
            Dim Args = GetArrayFromPrimitive(ArgsArray)
            Dim Types(Args.Length - 1) As System.Type
            For i = 0 To Args.Length - 1
                Try
                    Types(i) = Args(i).GetType
                Catch
                    Types(i) = GetType(Object)
                End Try
            Next
            Try
                Dim P = T.GetProperty(PropertyName, Types)
                P.SetValue(O, ValueOf(NewValueH), Args)
                Return True
            Catch
                Try
                    Dim F = T.GetField(PropertyName)
                    F.SetValue(O, ValueOf(NewValueH))
                    Return True
                Catch ex As Exception
                    Return False
                End Try

            End Try
        Catch
            Return False
        End Try
    End Function

#End Region
#Region "Object Conversions"
    ''' <summary>
    ''' Convert a given object to string
    ''' </summary>
    Public Function ToString(ByVal H As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        On Error Resume Next
        ' If ValueOf gives Nothing, ToString throws and Resume Next reaches the empty-string
        ' return.
        Return ValueOf(H).ToString
        Return ""
    End Function


    ''' <summary>
    ''' Convert a given object to number
    ''' </summary>
    Public Function ToNumber(ByVal H As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        ' With Resume Next each failing Return is skipped, so the first conversion that succeeds
        ' wins. Text none of them parse, such as "abc", falls to Val and gives 0.
        On Error Resume Next
        Dim Str = ValueOf(H)
        Return CDbl(Str)
        Return CSng(Str)
        Return CInt(Str)
        Return Val(Str.ToString)
        Return 0
    End Function

    ''' <summary>
    ''' Convert a given Object to a native string object
    ''' </summary>
    Public Function ToNativeString(ByVal [Str] As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return "STR://" & ValueOf(Str).ToString

    End Function

    ''' <summary>
    ''' Convert a given Object to a native int object
    ''' </summary>
    Public Function ToNativeInteger(ByVal [Str] As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return "INT://" & ValueOf(Str).ToString

    End Function

    ''' <summary>
    ''' Convert a given Object to a native double object
    ''' </summary>
    Public Function ToNativeDouble(ByVal [Str] As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return "DBL://" & ValueOf(Str).ToString
    End Function

    ''' <summary>
    ''' Convert a given Object to a native boolean object
    ''' </summary>
    Public Function ToNativeBoolean(ByVal [Str] As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return "BOO://" & ValueOf(Str).ToString
    End Function

    ''' <summary>
    ''' Convert a given array to a native array object
    ''' </summary>
    Public Function ToNativeArray(ByVal Array As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return CreateHandleFor(GetArrayFromPrimitive(Array))
    End Function

    ''' <summary>
    ''' Convert a given array to a typed array conatining inter interop object
    ''' </summary>
    ''' <param name="Array">Source array</param>
    ''' <param name="TypeName">Assembly qualified name of the type of each element</param>
    Public Function ToTypedNativeArray(ByVal Array As Microsoft.SmallBasic.Library.Primitive, ByVal TypeName As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim T As Type = GetTypeByName(TypeName)

            Dim values = GetArrayFromPrimitive(Array)
            ' Elements that cannot be stored in an array of T are skipped and keep T's default
            ' value, such as 0 for Integer or Nothing for reference types.
            Dim DestArr As System.Array = System.Array.CreateInstance(T, values.Length)

            For i = 0 To values.Length - 1
                Try
                    DestArr(i) = values(i)
                Catch ex As Exception

                End Try

            Next

            Return CreateHandleFor(DestArr)
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Convert a given native array object to a Small Basic array
    ''' </summary>
    Public Function ConvertNativeArray(ByVal H As Microsoft.SmallBasic.Library.Primitive, ByVal AsNative As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim R As New Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)
            Dim A = ValueOf(H)
            Dim I As Integer = 0

            ' Any enumerable works, and keys start at 0. AsNative must be exactly "True" to get
            ' handles; otherwise each item's ToString text is stored, and there a Nothing item
            ' makes the whole result "".
            For Each Item In CType(A, System.Collections.IEnumerable)
                If AsNative.ToString = "True" Then
                    R(I) = CreateHandleFor(Item)
                Else
                    R(I) = Item.ToString
                End If

                I += 1
            Next
            Return Microsoft.SmallBasic.Library.Primitive.ConvertFromMap(R)

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Friend Function ConvertNativeArrayInternal(ByVal O As System.Collections.IEnumerable, ByVal AsNative As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim R As New Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)
            Dim I As Integer = 0

            For Each Item In O
                If AsNative.ToString = "True" Then
                    R(I) = CreateHandleFor(Item)
                Else
                    R(I) = Item.ToString
                End If

                I += 1
            Next
            Return Microsoft.SmallBasic.Library.Primitive.ConvertFromMap(R)

        Catch ex As Exception
            Return ""
        End Try

    End Function
#End Region
#Region "Indexer"
    ''' <summary>
    ''' Get the default item of an object
    ''' </summary>
    ''' <param name="ObjH">Interop object handle</param>
    ''' <param name="IndexH">Index value(interop handle or primitive)</param>
    Public Function GetDefault(ByVal ObjH As Microsoft.SmallBasic.Library.Primitive, ByVal IndexH As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try


            Dim O = ValueOf(ObjH)
            Dim V = ValueOf(IndexH)
            ' O(V) is a late-bound call, so it works for arrays and for any type with a default
            ' property that accepts V.
            Return CreateHandleFor(O(V))

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
#Region "Delegates"


    ''' <summary>
    ''' Convert a sub to a dedegate invoking it
    ''' </summary>
    Public Function ConvertSubToDelegate(ByVal SubName As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        On Error Resume Next
        Return CreateHandleFor(SmallBasic.CreateDelegateForSub(SubName))

    End Function
    ''' <summary>
    ''' Invoke a given delegate
    ''' </summary>
    ''' <param name="H">Delegate Handle</param>
    ''' <param name="ArgsArray">Arguments to pass to the delegate</param>
    Public Function InvokeDelegate(ByVal H As Microsoft.SmallBasic.Library.Primitive, ByVal ArgsArray As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try


            ' A handle that is not a delegate fails the cast and returns Nothing.
            Dim D As [Delegate] = ValueOf(H)
            Dim Args = GetArrayFromPrimitive(ArgsArray)
            Return CreateHandleFor(D.DynamicInvoke(Args))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Add a delegate handler for a given interop object
    ''' </summary>
    ''' <param name="ObjH">Interop object handle</param>
    ''' <param name="EventName">Event name</param>
    ''' <param name="DelegateH">Delegate</param>
    Public Function AddEventHandler(ByVal ObjH As Microsoft.SmallBasic.Library.Primitive, ByVal EventName As Microsoft.SmallBasic.Library.Primitive, ByVal DelegateH As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim O = ValueOf(ObjH)
            Dim D As [Delegate] = ValueOf(DelegateH)

            Dim T As Type = O.GetType

            ' Only public events are found. The delegate must already be of the event's handler
            ' type, or AddEventHandler throws and "False" is returned.
            Dim E As System.Reflection.EventInfo = T.GetEvent(EventName)
            E.AddEventHandler(O, D)
            Return "True"
        Catch ex As Exception
            Return "False"
        End Try
    End Function

#Region "Compilation methods"

    ''' <summary>
    ''' Adapts a parameterless Small Basic callback to the (sender, EventArgs) handler shape; the
    ''' sender and arguments are dropped.
    ''' </summary>
    Private Class EventHandlerConverter
        Private S As Microsoft.SmallBasic.Library.SmallBasicCallback
        Public Sub New(ByVal D As Microsoft.SmallBasic.Library.SmallBasicCallback)
            S = D
        End Sub

        Public Sub Main(ByVal Sender As Object, e As EventArgs)
            S.Invoke()
        End Sub
    End Class

    Private Class RoutedEventHandlerConverter
        Private S As Microsoft.SmallBasic.Library.SmallBasicCallback
        Public Sub New(ByVal D As Microsoft.SmallBasic.Library.SmallBasicCallback)
            S = D
        End Sub

        Public Sub Main(ByVal Sender As Object, e As Windows.RoutedEventArgs)
            Try
                ' Senders that are not a FrameworkElement make DirectCast throw; that is ignored
                ' and the callback still runs.
                ZENLANIX.Controls.SetLastEventSource(DirectCast(Sender, Windows.FrameworkElement))
            Catch
            End Try

            S.Invoke()
        End Sub
    End Class



    Private CompiledConverters As New Dictionary(Of String, Reflection.Assembly)

#End Region


    ''' <summary>
    ''' Remove a given event from a given object
    ''' </summary>
    ''' <param name="ObjH">Interop object handle</param>
    ''' <param name="EventName">Event name</param>
    ''' <param name="DelegateH">Delegate</param>
    Public Function RemoveEventHandler(ByVal ObjH As Microsoft.SmallBasic.Library.Primitive, ByVal EventName As Microsoft.SmallBasic.Library.Primitive, ByVal DelegateH As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim O = ValueOf(ObjH)
            Dim D = ValueOf(DelegateH)

            Dim T As Type = O.GetType

            Dim E As System.Reflection.EventInfo = T.GetEvent(EventName)
            ' Pass the handle used with AddEventHandler so the same delegate is removed.
            E.RemoveEventHandler(O, D)
            Return "True"
        Catch ex As Exception
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Convert a given Delegate to a given delegate type
    ''' </summary>
    ''' <param name="DelH"></param>
    ''' <param name="DelegateTypeName"></param>
    Public Function ConvertDelegate(ByVal DelH As Microsoft.SmallBasic.Library.Primitive, ByVal DelegateTypeName As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Dim D As [Delegate] = ValueOf(DelH)
        ' Unlike the other members, a handle that is not a delegate raises the cast error to the
        ' caller.
        Return CreateHandleFor(ConvertDelegate(D, DelegateTypeName))
    End Function


#End Region
End Module
