' Keeps string settings in a dictionary that is loaded once from a file beside the running
' program. The whole file is rewritten after every Set or ClearAll. Each line holds a
' percent-escaped key, an equals sign and a percent-escaped value, so equals signs and line breaks
' inside the data survive the split on read.
Imports Microsoft.SmallBasic.Library
Imports System.Text

<SmallBasicType()> _
Public Module Settings
    Private Values As Dictionary(Of String, String)
    Private SettingFilePath As String = Reflection.Assembly.GetEntryAssembly.Location & ".sbsettings"

    Public ReadOnly Property SettingFile() As Primitive
        Get
            Return SettingFilePath
        End Get
    End Property


    Sub New()
        Values = LoadSettingFile()
    End Sub

    Private Function LoadSettingFile() As Dictionary(Of String, String)
        Try
            Values = New Dictionary(Of String, String)
            ' If the file is missing or can't be read, the outer Catch returns the empty
            ' dictionary.
            Dim Lines() As String = My.Computer.FileSystem.ReadAllText(SettingFile).Split(New String() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)
            For Each V As String In Lines
                Try
                    Dim t() As String = V.Split("=")
                    ' A line without an equals sign, or with a repeated key, throws here and is
                    ' skipped, so the first occurrence of a key wins.
                    Values.Add(Uri.UnescapeDataString(t(0)), Uri.UnescapeDataString(t(1)))
                Catch
                End Try
            Next
            Return Values
        Catch
            Return Values
        End Try
    End Function

    Private Function SaveSettingFile() As Primitive
        Try
            Dim Content As New StringBuilder
            For Each V As String In Values.Keys
                Content.AppendLine(Uri.EscapeDataString(v) & "=" & Uri.EscapeDataString(Values(v)))
            Next
            My.Computer.FileSystem.WriteAllText(SettingFile, Content.ToString, False)
            ' The status comes back as the text True or False.
            Return "True"
        Catch ex As Exception
            Return "False"
        End Try
    End Function

    Public Function [Get](ByVal PropertyName As Primitive) As Primitive
        Try
            If Values.ContainsKey(PropertyName) Then Return Values(PropertyName)
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub [Set](ByVal PropertyName As Primitive, ByVal StrValue As Primitive)
        Try
            ' An empty value deletes the key, so an empty result from Get also means the key is
            ' unset.
            If StrValue.ToString = "" Then
                Values.Remove(PropertyName)
            ElseIf Values.ContainsKey(PropertyName) Then
                Values(PropertyName) = StrValue
            Else
                Values.Add(PropertyName, StrValue)
            End If
            SaveSettingFile()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ClearAll()
        Values = New Dictionary(Of String, String)
        SaveSettingFile()
    End Sub
End Module
