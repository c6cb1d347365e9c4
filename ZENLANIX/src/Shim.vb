' Lets a WPF window serve as the IWin32Window owner that Windows Forms ShowDialog expects.
Imports System.Windows.Interop
Imports System.Windows
Imports SW = System.Windows
Imports System.Windows.Forms

Friend Class Shim
  Implements System.Windows.Forms.IWin32Window

  Private interopHelper As WindowInteropHelper

  Public Sub New(ByVal owner As SW.Window)
    interopHelper = New WindowInteropHelper(owner)
  End Sub

  Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
    Get
      ' Read on each call; it is zero until the WPF window has a native handle.
      Return interopHelper.Handle
    End Get
  End Property

End Class
