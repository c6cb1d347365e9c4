Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.SmallBasic.Library

<SmallBasicType()> _
Public Module Dialogs
  ''' <summary>
  ''' The dialog thread writes this while the caller holds DialogsLocking and waits in Join.
  ''' </summary>
  Private _Result As String
  Private DialogsLocking As New Object

  Private _errorDialogTitle As String = "Error"
  Private _informationDialogTitle As String = "Message"
  Private _promptDialogTitle As String = "Prompt dialog"

  Private _loginDialogTitle As String = "Please enter your credentials"
  Private _loginDialogUserName As String = "&Username :"
  Private _loginDialogPassWord As String = "&Password :"

  ''' <summary>
  ''' Runs once before the module is first used. It makes sure the graphics window exists, because
  ''' the message boxes and the login form use it as owner.
  ''' </summary>
  Sub New()
    If Not Shapes_Internal.GetGWinInternal("_windowCreated") Then
      Shapes_Internal.CallGWinSubInternal("CreateWindow")
    End If
  End Sub

  ''' <summary>
  ''' Prompt the user for a file
  ''' </summary>
  ''' <returns>The full path of the file if the user selects one, empty string otherwise</returns>
  Public Function AskForFile() As Primitive
    ' File dialogs need an STA thread, so each one runs on its own thread and the caller blocks in
    ' Join. The lock stops a second call from overwriting _Result before this call returns it.
    SyncLock DialogsLocking
      Dim ThreadStarter As New System.Threading.ThreadStart(Sub() AskForFileInternal("All Files (*.*) |*.*"))
      Dim t As New System.Threading.Thread(ThreadStarter)
      t.SetApartmentState(Threading.ApartmentState.STA)
      t.Start()
      t.Join()
      Return _Result
    End SyncLock
  End Function

  Public Function AskForFile2(ByVal FileExtension As Primitive) As Primitive
    SyncLock DialogsLocking
      ' Removes ".", "|", "*" and spaces, then uppercases, so ".txt" gives "TXT files (*.TXT)
      ' |*.TXT". Removing "|" keeps the filter to a single description/pattern pair.
      Dim ThreadStarter As New System.Threading.ThreadStart(Sub() AskForFileInternal(FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper() & " files (*." & FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper() & ") |*." & FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper()))
      Dim t As New System.Threading.Thread(ThreadStarter)
      t.SetApartmentState(Threading.ApartmentState.STA)
      t.Start()
      t.Join()
      Return _Result
    End SyncLock
  End Function

  Private Function AskForFileInternal(ByVal Filter As String) As Primitive
    Dim Dialog As New OpenFileDialog()
    Dialog.Filter = Filter
    ' Only FileName is read.
    Dialog.Multiselect = False
    ' Any result other than OK, including closing the window, gives "".
    If Dialog.ShowDialog() = DialogResult.OK Then
      _Result = Dialog.FileName
    Else
      _Result = ""
    End If
  End Function

  ''' <summary>
  ''' Prompt the user for a save location
  ''' </summary>
  ''' <returns>The full path of the save location if the user selects one, empty string otherwise</returns>
  Public Function AskForSaveLocation() As Primitive
    SyncLock DialogsLocking
      Dim ThreadStarter As New System.Threading.ThreadStart(Sub() AskForSaveLocationInternal("All Files (*.*) |*.*"))
      Dim t As New System.Threading.Thread(ThreadStarter)
      t.SetApartmentState(Threading.ApartmentState.STA)
      t.Start()
      t.Join()
      Return _Result
    End SyncLock
  End Function

  Public Function AskForSaveLocation2(ByVal FileExtension As Primitive) As Primitive
    SyncLock DialogsLocking
      ' Builds the same filter as AskForFile2.
      Dim ThreadStarter As New System.Threading.ThreadStart(Sub() AskForSaveLocationInternal(FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper() & " files (*." & FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper() & ") |*." & FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper()))
      Dim t As New System.Threading.Thread(ThreadStarter)
      t.SetApartmentState(Threading.ApartmentState.STA)
      t.Start()
      t.Join()
      Return _Result
    End SyncLock
  End Function

  Private Function AskForSaveLocationInternal(ByVal Filter As String) As Primitive
    Dim Dialog As New SaveFileDialog()
    Dialog.Filter = Filter
    If Dialog.ShowDialog() = DialogResult.OK Then
      _Result = Dialog.FileName
    Else
      _Result = ""
    End If
  End Function

  ''' <summary>
  ''' Prompt the user for a directory
  ''' </summary>
  ''' <returns>The full path of the directory if the user selects one, empty string otherwise</returns>
  Public Function AskForDirectory() As Primitive
    SyncLock DialogsLocking
      Dim ThreadStarter As New System.Threading.ThreadStart(Sub() AskForDirectoryInternal())
      Dim t As New System.Threading.Thread(ThreadStarter)
      t.SetApartmentState(Threading.ApartmentState.STA)
      t.Start()
      t.Join()
      Return _Result
    End SyncLock
  End Function

  Private Function AskForDirectoryInternal() As Primitive
    Dim Dialog As New FolderBrowserDialog
    ' Browsing cannot go above the desktop.
    Dialog.RootFolder = Environment.SpecialFolder.Desktop
    If Dialog.ShowDialog() = DialogResult.OK Then
      _Result = Dialog.SelectedPath
    Else
      _Result = ""
    End If
  End Function

  ''' <summary>
  ''' Prompt the user for a color
  ''' </summary>
  ''' <returns>color_RGB if the user select one, empty string otherwise</returns>
  Public Function AskForColor() As Primitive
    Dim Dialog As New ColorDialog()
    Dialog.AllowFullOpen = True
    Dialog.AnyColor = True
    Dialog.FullOpen = True
    Dialog.SolidColorOnly = True
    If Dialog.ShowDialog() = DialogResult.OK Then
      Dim c As System.Drawing.Color = Dialog.Color
      ' Going through GraphicsWindow returns the colour in the format Small Basic uses. Alpha is
      ' dropped.
      Return GraphicsWindow.GetColorFromRGB(c.R.ToString(), c.G.ToString(), c.B.ToString())
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Prompt the user for seleting a font
  ''' </summary>
  ''' <returns>pfont if the user select one, empty string otherwise</returns>
  Public Function AskForFont() As Primitive
    Dim Dialog As New FontDialog()
    Dialog.FontMustExist = True
    Dialog.ShowColor = False
    Dialog.ShowEffects = False
    Dialog.ShowApply = False

    If Dialog.ShowDialog() = DialogResult.OK Then
      Dim f As System.Drawing.Font = Dialog.Font
      ' The format is "size|name". Math.Round rounds half to even, so 10.5 pt gives "10" and 11.5
      ' pt gives "12".
      Return CStr(Math.Round(f.SizeInPoints)) & "|" & f.Name
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Prompt the user for a single line of text.
  ''' </summary>
  ''' <returns>The text that the user enters, empty string otherwise</returns>
  Public Function AskForTextLine(ByVal Prompt As Primitive) As Primitive
    ' InputBox returns "" when cancelled, so a cancel and an empty entry look the same.
    Return InputBox(Prompt.ToString(), T_PromptDialogTitle)
  End Function

  ''' <summary>
  ''' Show a message to the user
  ''' </summary>
  ''' <param name="Msg">Message to be displayed</param>
  Public Function ShowMessage(ByVal Msg As Primitive) As Primitive
    GraphicsWindow.ShowMessage(Msg, T_InformationDialogTitle)
    Return ""
  End Function

  ''' <summary>
  ''' Prompt the user for a yes or no answer to a question.
  ''' </summary>
  ''' <param name="Msg">The question to be asked</param>
  ''' <returns>Yes if the user selects Yes, No otherwise</returns>
  Public Function AskForYesNo(ByVal Msg As Primitive) As Primitive

    Try
      ' InvokeWithReturn runs this on the graphics window's thread. That window is the owner, so
      ' the box stays in front of it.
      Dim invoker As New Internal.InvokeHelperWithReturn(Function() System.Windows.MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), System.Windows.Window), Msg, T_PromptDialogTitle, System.Windows.MessageBoxButton.YesNo))
      ' WPF MessageBoxResult and Windows Forms DialogResult share the values 6 for Yes and 7 for
      ' No, so this comparison matches.
      Select Case Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", invoker)
        Case DialogResult.Yes
          Return "Yes"

        Case DialogResult.No
          Return "No"

      End Select
    Catch ex As Exception
      ' Errors are shown in a box with no owner, and the answer falls back to "No".
      System.Windows.MessageBox.Show(ex.ToString)
    End Try

    Return "No"

  End Function


  Public Function AskForYesNoOrCancel(ByVal Msg As Primitive) As Primitive

    Try

      ' Works the same way as AskForYesNo; Cancel is 2 in both enums.
      Dim invoker As New Internal.InvokeHelperWithReturn(Function() System.Windows.MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), System.Windows.Window), Msg, T_PromptDialogTitle, System.Windows.MessageBoxButton.YesNoCancel))
      Select Case Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", invoker)
        Case DialogResult.Yes
          Return "Yes"

        Case DialogResult.No
          Return "No"

        Case DialogResult.Cancel
          Return "Cancel"

      End Select


    Catch ex As Exception
      System.Windows.MessageBox.Show(ex.ToString)
    End Try

    ' An error or an unmatched result gives "Cancel".
    Return "Cancel"

  End Function


  ''' <summary>
  ''' shows a red "OK" message box
  ''' </summary>
  ''' <param name="Msg">message text</param>
  Public Function ShowMessageAsError(ByVal Msg As Primitive) As Primitive
    Try
      Dim invoker As New Internal.InvokeHelperWithReturn(Function() System.Windows.MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), System.Windows.Window), Msg, T_ErrorDialogTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error))
      Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", invoker)

    Catch ex As Exception
      System.Windows.MessageBox.Show(ex.ToString)
    End Try
    Return ""
  End Function

  ''' <summary>
  ''' shows a yellow "!" message box
  ''' </summary>
  ''' <param name="Msg">message text</param>
  Public Function ShowMessageAsWarning(ByVal Msg As Primitive) As Primitive
    Try
      ' Uses the information caption, because there is no separate warning caption.
      Dim invoker As New Internal.InvokeHelperWithReturn(Function() System.Windows.MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), System.Windows.Window), Msg, T_InformationDialogTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation))
      Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", invoker)

    Catch ex As Exception
      System.Windows.MessageBox.Show(ex.ToString)
    End Try
    Return ""
  End Function

  ''' <summary>
  ''' shows a blue "ⓘ" message box
  ''' </summary>
  ''' <param name="Msg">mesage text</param>
  Public Function ShowMessageAsInformation(ByVal Msg As Primitive) As Primitive
    Try
      Dim invoker As New Internal.InvokeHelperWithReturn(Function() System.Windows.MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), System.Windows.Window), Msg, T_InformationDialogTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information))
      Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", invoker)

    Catch ex As Exception
      System.Windows.MessageBox.Show(ex.ToString)
    End Try
    Return ""
  End Function


  ''' <summary>
  ''' Prompt the user for a user name and password in the same dialog.
  ''' </summary>
  ''' <returns>The user name and password in the following format on success: "Username:Password". Empty string otherwise</returns>
  Public Function AskForLoginCredentials() As Primitive
    Try
      ' The form is built and shown on the graphics window's thread, and Shim makes that window
      ' its owner.
      Dim invoker As New Internal.InvokeHelperWithReturn(Function() AskForLoginCredentialsInternal())
      Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", invoker)
    Catch ex As Exception
      System.Windows.MessageBox.Show(ex.ToString)
    End Try
    Return ""
  End Function

  Private Function AskForLoginCredentialsInternal() As Primitive
    Dim LoginDialog As New LoginForm
    LoginDialog.Text = T_LoginDialogTitle
    LoginDialog.UsernameLabel.Text = T_LoginDialogUserName
    LoginDialog.PasswordLabel.Text = T_LoginDialogPassWord

    LoginDialog.ShowDialog(New Shim(Shapes_Internal.GetGWinInternal("_window")))
    ' Colons are removed from both fields so the single ":" stays the separator, e.g. "a:b" and
    ' "c" give "ab:c". Empty fields give ":".
    Return LoginDialog.UsernameTextBox.Text.Replace(":", "") & ":" & LoginDialog.PasswordTextBox.Text.Replace(":", "")
  End Function


  ''' <summary>
  ''' gets or sets the default caption for error MessageBoxes
  ''' </summary>
  Public Property T_ErrorDialogTitle() As Primitive
    Get
      Return _errorDialogTitle
    End Get
    Set(ByVal value As Primitive)
      ' The caption is read each time a dialog opens, so a new value applies from the next dialog
      ' on.
      _errorDialogTitle = value
    End Set
  End Property

  ''' <summary>
  ''' gets or sets the default caption for information MessageBoxes
  ''' </summary>
  Public Property T_InformationDialogTitle() As Primitive
    Get
      Return _informationDialogTitle
    End Get
    Set(ByVal value As Primitive)
      _informationDialogTitle = value
    End Set
  End Property

  ''' <summary>
  ''' gets or sets the default caption for prompt answer MessageBoxes
  ''' </summary>
  Public Property T_PromptDialogTitle() As Primitive
    Get
      Return _promptDialogTitle
    End Get
    Set(ByVal value As Primitive)
      _promptDialogTitle = value
    End Set
  End Property


  ''' <summary>
  ''' gets or sets the default caption for LoginCredentials Dialog
  ''' </summary>
  Public Property T_LoginDialogTitle() As Primitive
    Get
      Return _loginDialogTitle
    End Get
    Set(ByVal value As Primitive)
      _loginDialogTitle = value
    End Set
  End Property


  ''' <summary>
  ''' gets or sets the default caption for LoginCredentials Dialog CredUsertName Title
  ''' </summary>
  Public Property T_LoginDialogUserName() As Primitive
    Get
      Return _loginDialogUserName
    End Get
    Set(ByVal value As Primitive)
      _loginDialogUserName = value
    End Set
  End Property


  ''' <summary>
  ''' gets or sets the default caption for LoginCredentials Dialog CredPassword Title
  ''' </summary>
  Public Property T_LoginDialogPassWord() As Primitive
    Get
      Return _loginDialogPassWord
    End Get
    Set(ByVal value As Primitive)
      _loginDialogPassWord = value
    End Set
  End Property


End Module
