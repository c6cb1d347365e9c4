''' <summary>
''' Checks that Settings keeps key=value lines in a file named after the entry assembly with
''' ".sbsettings" added, and that a separate process started with RunChild reads the same value
''' back. The expected file text shows '=', CR and LF escaped as %3D, %0D and %0A, so each entry
''' stays on one line. An empty value deletes its line, and ClearAll leaves an empty file.
''' </summary>
Module SettingsTests
    Sub Run()
        Check("Settings.Set and Get, kept in the file beside the program; an empty value removes the key; ClearAll", Sub()
            Dim File = Reflection.Assembly.GetEntryAssembly().Location & ".sbsettings"
            Assert.Equal(File, CStr(ZENLANIX.Settings.SettingFile))
            ' Clearing first keeps entries from earlier runs out of the exact file text compared
            ' below.
            ZENLANIX.Settings.ClearAll()
            ZENLANIX.Settings.Set("colour", "a=b" & vbCrLf & "c")
            ZENLANIX.Settings.Set("size", "12")
            Assert.Equal("a=b" & vbCrLf & "c", CStr(ZENLANIX.Settings.Get("colour")))
            ' Another run of the program reads the value back from the file.
            Assert.Equal("a=b" & vbLf & "c", InstancesTests.RunChild("PrintSetting").Replace(vbCrLf, vbLf))
            Assert.Equal("colour=a%3Db%0D%0Ac" & Environment.NewLine & "size=12" & Environment.NewLine, IO.File.ReadAllText(File))
            ZENLANIX.Settings.Set("size", "")
            Assert.Equal("", CStr(ZENLANIX.Settings.Get("size")))
            Assert.DoesNotContain("size", IO.File.ReadAllText(File))
            ZENLANIX.Settings.ClearAll()
            Assert.Equal("", CStr(ZENLANIX.Settings.Get("colour")))
            Assert.Equal("", IO.File.ReadAllText(File))
        End Sub)
    End Sub
End Module
