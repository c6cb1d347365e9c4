''' <summary>
''' Checks that the Shift, Ctrl and Alt queries each return the text False while no key is held.
''' </summary>
Module KeyboardTests
    Sub Run()
        Check("Keyboard: Shift, Ctrl and Alt answer False with no key held", Sub()
            Assert.Equal("False", CStr(ZENLANIX.Keyboard.IsShiftPressed))
            Assert.Equal("False", CStr(ZENLANIX.Keyboard.IsControlPressed))
            Assert.Equal("False", CStr(ZENLANIX.Keyboard.IsAltPressed))
        End Sub)
    End Sub
End Module
