''' <summary>
''' Against the local FTP server that the test command starts; FTP_PORT, FTP_USER, FTP_PASSWORD and
''' FTP_FOLDER say where it is.
''' </summary>
Module FTPTests
    ''' <summary>
    ''' Throws with a hint when a variable is missing or empty, so a test fails plainly instead of
    ''' reaching a wrong server.
    ''' </summary>
    Private Function Setting(ByVal Name As String) As String
        Dim Value = Environment.GetEnvironmentVariable(Name)
        If String.IsNullOrEmpty(Value) Then Throw New InvalidOperationException(Name & " is not set: run the tests with tests/run")
        Return Value
    End Function

    Private Function ServerPath(ByVal Name As String) As String
        Return "ftp://127.0.0.1:" & Setting("FTP_PORT") & "/" & Name
    End Function

    Sub Run()
        Check("FTP.UploadFile sends a local file to the server", Sub()
            Dim Local = IO.Path.Combine(TempFolder(), "upload.txt")
            IO.File.WriteAllText(Local, "uploaded by ZENLANIX")
            Assert.Equal("SUCCESS", CStr(ZENLANIX.FTP.UploadFile(ServerPath("upload.txt"), Local, Setting("FTP_USER"), Setting("FTP_PASSWORD"))))
            ' The file is read straight from the server's folder on disk, so this check does not
            ' rely on FTP.DownloadFile.
            Assert.Equal("uploaded by ZENLANIX", IO.File.ReadAllText(IO.Path.Combine(Setting("FTP_FOLDER"), "upload.txt")))
        End Sub)

        Check("FTP.DownloadFile brings a server file back byte for byte", Sub()
            ' The 3000 bytes run from 0 to 250 and start over, so they are not text, and any byte
            ' changed in transfer shows in the comparison.
            Dim Bytes = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
            IO.File.WriteAllBytes(IO.Path.Combine(Setting("FTP_FOLDER"), "download.bin"), Bytes)
            Dim Local = IO.Path.Combine(TempFolder(), "download.bin")
            Assert.Equal("SUCCESS", CStr(ZENLANIX.FTP.DownloadFile(ServerPath("download.bin"), Local, Setting("FTP_USER"), Setting("FTP_PASSWORD"))))
            Assert.Equal(Bytes, IO.File.ReadAllBytes(Local))
        End Sub)

        Check("FTP with a wrong password answers the error message", Sub()
            ' The refused download must answer some message that is neither SUCCESS nor empty, and
            ' it must leave no local file behind.
            Dim Answer = CStr(ZENLANIX.FTP.DownloadFile(ServerPath("download.bin"), IO.Path.Combine(TempFolder(), "refused.bin"), Setting("FTP_USER"), "wrong"))
            Assert.NotEqual("SUCCESS", Answer)
            Assert.NotEqual("", Answer)
            Assert.False(IO.File.Exists(IO.Path.Combine(TempFolder(), "refused.bin")))
        End Sub)
    End Sub
End Module
