''' <summary>
''' Exposes the keyboard's modifier-key state and the last key received to SmallBasic programs as
''' read-only properties. Shift, Control and Alt are queried at each read, with no caching.
''' </summary>
<Microsoft.SmallBasic.Library.SmallBasicType()> _
Public Module Keyboard

  Public ReadOnly Property IsShiftPressed As Microsoft.SmallBasic.Library.Primitive
    Get
      Return My.Computer.Keyboard.ShiftKeyDown
    End Get
  End Property

  Public ReadOnly Property IsControlPressed As Microsoft.SmallBasic.Library.Primitive
    Get
      Return My.Computer.Keyboard.CtrlKeyDown
    End Get
  End Property

  Public ReadOnly Property IsAltPressed As Microsoft.SmallBasic.Library.Primitive
    Get
      Return My.Computer.Keyboard.AltKeyDown
    End Get
  End Property

  Public ReadOnly Property LastReceivedKey As Microsoft.SmallBasic.Library.Primitive
    Get
      ' This value comes from the graphics window's record of the last key. It is not taken from
      ' the system keyboard state that the properties above query.
      Return Microsoft.SmallBasic.Library.GraphicsWindow.LastKey
    End Get
  End Property

End Module
