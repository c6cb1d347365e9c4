' Contract for a data file: its path, whether it can be read or written, and a way to close it.
Imports Microsoft.SmallBasic.Library

Friend Interface IDataFile
    ReadOnly Property FilePath As String
    ReadOnly Property CanRead As Boolean
    ReadOnly Property CanWrite As Boolean
    Sub Close()
End Interface
