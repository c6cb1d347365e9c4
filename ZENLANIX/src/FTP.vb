Imports Microsoft.SmallBasic.Library

''' <summary>
''' The FTP object provides methods that enable basic file transfer between the local computer and a File 
''' Transfer Protocol (FTP) server
''' </summary>
<SmallBasicType()> _
Public Module FTP
	''' <summary>
	''' Downloads the specified FTP file
	''' </summary>
	''' <param name="serverFilePath">Path on the server of the file to download.</param>
	''' <param name="localFilePath">Location to save the downloaded file.</param>
	''' <param name="userName">User name to use for logging into the FTP server.</param>
	''' <param name="password">Password to use for logging into the FTP server.</param>
	''' <returns>Returns the status of the download process.
	''' <example><para>ftp.DownloadFile(""/home/userName/myDirectory/File2.txt"", ""D:\Documents\File2.txt"", ""UseAnyone"",   ""PasswordHere"")
	''' </para></example>
	''' </returns>
	Public Function DownloadFile(ByVal serverFilePath As Primitive, ByVal localFilePath As Primitive, _
	ByVal userName As Primitive, ByVal password As Primitive) As Primitive
		' Failures come back as the exception message instead of an error, so a program checks the
		' result against "SUCCESS".
		Try
			My.Computer.Network.DownloadFile(serverFilePath, localFilePath, userName, password)
			Return "SUCCESS"
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function
	''' <summary>
	''' Uploads the specified file to the FTP server.
	''' </summary>
	''' <param name="serverFilePath">Path on the server to upload the file to.</param>
	''' <param name="localFilePath">Path of the local file to be uploaded.</param>
	''' <param name="userName">User name to use for logging into the FTP server.</param>
	''' <param name="password">Password to use for logging into the FTP server.</param>
    ''' <returns>Returns the status of the upload process.
	''' <example><para>ftp.UploadFile(""/home/userName/myDirectory/File2.txt"", ""D:\Documents\File2.txt"", ""UseAnyone"",   ""PasswordHere"")
	''' </para></example>
	''' </returns>
	Public Function UploadFile(ByVal serverFilePath As Primitive, ByVal localFilePath As Primitive, _
	ByVal userName As Primitive, ByVal password As Primitive) As Primitive
		' Failures come back as the exception message instead of an error, so a program checks the
		' result against "SUCCESS".
		Try
			' My.Computer.Network.UploadFile takes the local file first and the server address
			' second, which is the reverse of this method's parameter order.
			My.Computer.Network.UploadFile(localFilePath, serverFilePath, userName, password)
			Return "SUCCESS"
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function

End Module
