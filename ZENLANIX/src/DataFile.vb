' Manages a registry of open data files for Small Basic programs. Each file handle is its index in
' Files. The public Read and Write functions look up that handle, check that the entry can read or
' write, and then pass the call to the DataFile_READ or DataFile_WRITE instance. Reads return
' "None", "" or "False" for unusable handles instead of raising. Stacks are written by emptying
' the named Small Basic stack and are restored in their original order when read.
Imports Microsoft.SmallBasic.Library

<Microsoft.SmallBasic.Library.SmallBasicType()> _
Public Module DataFile
    ''' <summary>
    ''' The class registers all Files Being Used in the program
    ''' </summary>
    Friend Files As New List(Of IDataFile)

    'Writer
    Public Function CreateNewFileWriter(ByVal File As Primitive, ByVal ErraseData As Primitive) As Primitive
        Files.Add(New DataFile_WRITE(File, ErraseData))
        ' The new ID is its list index. For example, the third file created gets ID 2.
        Return Files.Count - 1
    End Function

    'Reader
    Public Function CreateNewFileReader(ByVal File As Primitive) As Primitive
        Files.Add(New DataFile_READ(File))
        Return Files.Count - 1
    End Function

    'Global
    Public Function CloseDataFile(DataFileID As Primitive) As Primitive
        ' An unknown or already closed ID has nothing to close.
        If Files.ElementAtOrDefault(DataFileID) Is Nothing Then _
            Return Nothing
        Files(DataFileID).Close()
        ' The slot is set to Nothing instead of being removed, so the IDs of later files keep
        ' pointing to the same entries.
        Files(DataFileID) = Nothing
    End Function

    'Reader
    Public Function ReadType(DataFileID As Primitive) As Primitive
        Dim FR As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If FR Is Nothing Then _
            Return "None"
        If Not FR.CanRead Then _
            Return "None"
        ' Unknown, closed or non-readable IDs have already returned "None", and CanReadAnything
        ' depends on that value.
        Return DirectCast(FR, DataFile_READ).ReadType
    End Function
    Public Function ReadVariable(DataFileID As Primitive) As Primitive
        Dim FR As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If FR Is Nothing Then _
            Return ""
        If Not FR.CanRead Then _
            Return ""
        Return DirectCast(FR, DataFile_READ).ReadVariable
    End Function
    Public Function ReadArray(DataFileID As Primitive) As Primitive
        Dim FR As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If FR Is Nothing Then _
            Return ""
        If Not FR.CanRead Then _
            Return ""
        Return DirectCast(FR, DataFile_READ).ReadArray
    End Function
    Public Function ReadStack(DataFileID As Primitive, StackName As Primitive) As Primitive
        Dim FR As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If FR Is Nothing Then _
            Return ""
        If Not FR.CanRead Then _
            Return ""
        Dim StackArray As String() = DirectCast(FR, DataFile_READ).ReadStack
        If StackArray.Length > 1 Then
            ' Pushes from index Length-2 down to 0, so element 0 is pushed last and ends up on top
            ' again. The final element is not pushed.
            For a = StackArray.Length - 2 To 0 Step -1
                Stack.PushValue(StackName, StackArray(a))
            Next
        End If
        Return "True"
    End Function

    Public Function CanReadAnything(DataFileID As Primitive) As Primitive
        Return ReadType(DataFileID).ToString <> "None"
    End Function

    'Writer
    Public Function WriteVariable(DataFileID As Primitive, Variable As Primitive) As Primitive
        Dim FW As IDataFile = Files(DataFileID)
        If FW Is Nothing Then _
            Return "False"
        If Not FW.CanWrite Then _
            Return "False"
        DirectCast(FW, DataFile_WRITE).WriteVariable(Variable)
        Return "True"
    End Function
    Public Function WriteArray(DataFileID As Primitive, Array As Primitive) As Primitive
        Dim FW As IDataFile = Files(DataFileID)
        If FW Is Nothing Then _
            Return "False"
        If Not FW.CanWrite Then _
            Return "False"
        DirectCast(FW, DataFile_WRITE).WriteArray(Interop.GetDictionnaryFromPrimitive(Array))
        Return "True"
    End Function
    Public Function WriteStack(DataFileID As Primitive, StackName As Primitive) As Primitive
        Dim FW As IDataFile = Files(DataFileID)
        If FW Is Nothing Then _
            Return "False"
        If Not FW.CanWrite Then _
            Return "False"
        ' Upper bound Count-1 gives one slot per stack value. An empty stack gives a zero-length
        ' array.
        Dim StackAsArray(Stack.GetCount(StackName) - 1) As String
        For a = 0 To StackAsArray.Length - 1
            ' Popping empties the stack and puts the top value at index 0. ReadStack pushes in
            ' reverse so that value returns to the top.
            StackAsArray(a) = Stack.PopValue(StackName)
        Next
        DirectCast(FW, DataFile_WRITE).WriteStack(StackAsArray)
        Return "True"
    End Function
End Module
