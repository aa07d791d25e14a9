' Provides Small Basic callable dialogs: file, save and folder pickers, color and font pickers, a
' text prompt, message boxes and a login form. The file and folder pickers each start a new STA
' thread to show the dialog and join it. That thread passes its answer back through the shared
' _Result field, so DialogsLocking must cover the whole start, join and read sequence. The message
' boxes and the login form are wrapped in delegates and passed to the graphics window's
' "InvokeWithReturn", with that window as their owner. Titles and labels come from the T_
' properties, which callers can change before showing a dialog.
Imports System.Drawing
Imports System.Windows
Imports Microsoft.SmallBasic.Library
Imports Microsoft.SmallBasic.Library.Internal


<SmallBasicType>
Public Module FCDialogs
    ''' <summary>
    ''' Serializes the thread-based pickers so that one caller cannot overwrite _Result before
    ''' another caller has read it.
    ''' </summary>
    Private DialogsLocking As New Object

    ''' <summary>
    ''' Runs once, before the module is first used; when "_windowCreated" reads false it calls
    ''' "VerifyAccess" on the graphics window through Shapes_Internal.
    ''' </summary>
    Sub New()
        If Not Shapes_Internal.GetGWinInternal("_windowCreated") Then
            Shapes_Internal.CallGWinSubInternal("VerifyAccess")
        End If
    End Sub

    Public Function AskForFile() As Primitive
        SyncLock DialogsLocking
            Dim dialogsthread As New System.Threading.ThreadStart(Sub() FCDialogs.AskForFileInternal("All Files (*.*) |*.*"))
            Dim t1 As New System.Threading.Thread(dialogsthread)
            ' The common file dialogs need a single-threaded apartment, and the caller's thread
            ' may not be one; the apartment state must be set before Start.
            t1.SetApartmentState(System.Threading.ApartmentState.STA)
            t1.Start()
            ' Join blocks until the dialog closes, so _Result already holds the answer when it is
            ' read below.
            t1.Join()

            ' Returns the chosen path, or empty text if the dialog was cancelled.
            Return _Result
        End SyncLock
    End Function

    Public Function AskForFile2(FileExtension As Primitive) As Primitive
        SyncLock DialogsLocking
            ' Strips dots, pipes, asterisks and spaces, then uppercases; for example ".txt" or "*.
            ' t xt" both become "TXT", giving the filter "TXT files (*.TXT) |*.TXT".
            Dim fileextstr = FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper()

            Dim dialogsthread As New System.Threading.ThreadStart(Sub() FCDialogs.AskForFileInternal(fileextstr & " files (*." & fileextstr & ") |*." & fileextstr))
            Dim t1 As New System.Threading.Thread(dialogsthread)
            t1.SetApartmentState(System.Threading.ApartmentState.STA)
            t1.Start()
            t1.Join()

            Return _Result
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs on the worker STA thread and reports only through _Result; callers never use its return
    ''' value.
    ''' </summary>
    Private Function AskForFileInternal(Filter As String) As Primitive
        Dim openFile As New OpenFileDialog
        openFile.Filter = Filter
        openFile.Multiselect = False

        If openFile.ShowDialog = DialogResult.OK Then
            _Result = openFile.FileName
        Else
            _Result = ""
        End If
    End Function

    Public Function AskForSaveLocation() As Primitive
        SyncLock DialogsLocking
            Dim dialogsthread As New System.Threading.ThreadStart(Sub() FCDialogs.AskForSaveLocationInternal("All Files (*.*) |*.*"))
            Dim t1 As New System.Threading.Thread(dialogsthread)
            t1.SetApartmentState(System.Threading.ApartmentState.STA)
            t1.Start()
            t1.Join()

            Return _Result
        End SyncLock
    End Function

    Public Function AskForSaveLocation2(FileExtension As Primitive) As Primitive
        SyncLock DialogsLocking
            ' Normalizes the extension the same way AskForFile2 does, so "png" gives the filter
            ' "PNG files (*.PNG) |*.PNG".
            Dim fileextstr = FileExtension.ToString().Replace(".", "").Replace("|", "").Replace("*", "").Replace(" ", "").ToUpper()

            Dim dialogsthread As New System.Threading.ThreadStart(Sub() FCDialogs.AskForSaveLocationInternal(fileextstr & " files (*." & fileextstr & ") |*." & fileextstr))
            Dim t1 As New System.Threading.Thread(dialogsthread)
            t1.SetApartmentState(System.Threading.ApartmentState.STA)
            t1.Start()
            t1.Join()

            Return _Result
        End SyncLock
    End Function

    Private Function AskForSaveLocationInternal(Filter As String) As Primitive
        Dim SaveFileDialog As New SaveFileDialog()
        SaveFileDialog.Filter = Filter
        If SaveFileDialog.ShowDialog = DialogResult.OK Then
            _Result = SaveFileDialog.FileName
        Else
            _Result = ""
        End If
    End Function

    Public Function AskForDirectory() As Primitive
        SyncLock DialogsLocking
            ' The directory picker takes no filter, so the method is passed directly instead of
            ' through a lambda.
            Dim dialogsthread As New System.Threading.ThreadStart(AddressOf FCDialogs.AskForDirectoryInternal)
            Dim t1 As New System.Threading.Thread(dialogsthread)
            t1.SetApartmentState(System.Threading.ApartmentState.STA)
            t1.Start()
            t1.Join()
            Return _Result

        End SyncLock

    End Function

    Private Function AskForDirectoryInternal() As Primitive
        Dim FolderDia As New FolderBrowserDialog()
        ' Rooting at the Desktop sets the top of the tree the user can browse.
        FolderDia.RootFolder = Environment.SpecialFolder.Desktop
        If FolderDia.ShowDialog = DialogResult.OK Then
            _Result = FolderDia.SelectedPath
        Else
            _Result = ""
        End If
    End Function

    ''' <summary>
    ''' Unlike the file pickers, this runs on the calling thread with no lock and no extra STA
    ''' thread.
    ''' </summary>
    Public Function AskForColor() As Primitive
        Dim ColorDia As New ColorDialog()
        ColorDia.AllowFullOpen = True
        ColorDia.AnyColor = True
        ColorDia.FullOpen = True
        ColorDia.SolidColorOnly = True

        If ColorDia.ShowDialog() = DialogResult.OK Then
            Dim c = ColorDia.Color
            ' Converts the chosen channels to Small Basic color text; for example R=255, G=128,
            ' B=0 gives "#FF8000".
            Return GraphicsWindow.GetColorFromRGB(c.R.ToString, c.G.ToString, c.B.ToString)
        End If

        Return ""
    End Function

    Public Function AskForFont() As Primitive
        Dim FontDia As New FontDialog()
        FontDia.FontMustExist = True
        FontDia.ShowColor = False
        FontDia.ShowEffects = False
        FontDia.ShowApply = False

        If FontDia.ShowDialog() = DialogResult.OK Then
            Dim SelectedFont = FontDia.Font
            ' Returns the size rounded to whole points, then a pipe, then the font name; for
            ' example 11.6 pt gives "12|" followed by the name.
            Return Math.Round(SelectedFont.SizeInPoints) & "|" & SelectedFont.Name
        End If

        Return ""
    End Function

    Public Function AskForTextLine(Prompt As Primitive) As Primitive
        ' InputBox returns empty text when the user cancels.
        Return InputBox(Prompt.ToString(), T_PromptDialogTitle)
    End Function

    Public Function ShowMessage(Msg As Primitive) As Primitive
        GraphicsWindow.ShowMessage(Msg, T_InformationDialogTitle)
        Return ""
    End Function

    Public Function AskForYesNo(Msg As Primitive) As Primitive
        Try
            ' The lambda builds a WPF MessageBox owned by the graphics window, and
            ' "InvokeWithReturn" runs it and hands back its result as x.
            Dim x = Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), Windows.Window), Msg, T_PromptDialogTitle, MessageBoxButton.YesNo)))

            If x = MessageBoxResult.Yes Then
                Return "Yes"
            ElseIf x = MessageBoxResult.No Then
                Return "No"
            End If
        Catch ex As Exception
            ' Shows the error and then falls through to the default "No".
            MessageBox.Show(ex.ToString)
        End Try

        ' Reached after an exception or on any result other than Yes or No.
        Return "No"
    End Function

    Public Function AskForYesNoOrCancel(Msg As Primitive) As Primitive
        Try
            Dim x = Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), Windows.Window), Msg, T_PromptDialogTitle, MessageBoxButton.YesNoCancel)))

            If x = MessageBoxResult.Yes Then
                Return "Yes"
            ElseIf x = MessageBoxResult.No Then
                Return "No"
            ElseIf x = MessageBoxResult.Cancel Then
                Return "Cancel"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        ' Also the answer after an exception or any unmatched result.
        Return "Cancel"
    End Function

    Public Function ShowMessageAsError(Msg As Primitive) As Primitive
        Try
            ' The box's result is discarded; only showing it matters.
            Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), Windows.Window), Msg, T_ErrorDialogTitle, MessageBoxButton.OK, MessageBoxImage.Error)))
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        Return ""
    End Function

    Public Function ShowMessageAsWarning(Msg As Primitive) As Primitive
        Try
            ' Uses the information title together with the warning icon.
            Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), Windows.Window), Msg, T_InformationDialogTitle, MessageBoxButton.OK, MessageBoxImage.Warning)))
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        Return ""
    End Function

    Public Function ShowMessageAsInformation(Msg As Primitive) As Primitive
        Try
            Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() MessageBox.Show(CType(Shapes_Internal.GetGWinInternal("_window"), Windows.Window), Msg, T_InformationDialogTitle, MessageBoxButton.OK, MessageBoxImage.Information)))
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Written by the worker STA threads and read by the callers once Join returns; guarded by
    ''' DialogsLocking.
    ''' </summary>
    Private _Result As String

    ''' <summary>
    ''' Each backing field stores plain text, and the setter converts the incoming Primitive to a
    ''' string.
    ''' </summary>
    Dim _errorDialogTitle As String = "Error"
    Public Property T_ErrorDialogTitle As Primitive
        Get
            Return _errorDialogTitle
        End Get
        Set(value As Primitive)
            _errorDialogTitle = value
        End Set
    End Property

    Dim _informationDialogTitle As String = "Message"
    Public Property T_InformationDialogTitle As Primitive
        Get
            Return _informationDialogTitle
        End Get
        Set(value As Primitive)
            _informationDialogTitle = value
        End Set
    End Property

    Dim _promptDialogTitle As String = "Prompt dialog"
    Public Property T_PromptDialogTitle As Primitive
        Get
            Return _promptDialogTitle
        End Get
        Set(value As Primitive)
            _promptDialogTitle = value
        End Set
    End Property

    Dim _loginDialogTitle As String = "Please enter your credentials"
    Public Property T_LoginDialogTitle As Primitive
        Get
            Return _loginDialogTitle
        End Get
        Set(value As Primitive)
            _loginDialogTitle = value
        End Set
    End Property

    ''' <summary>
    ''' The ampersand marks the next letter as the label's access key in Windows Forms.
    ''' </summary>
    Dim _loginDialogUserName As String = "&Username :"
    Public Property T_LoginDialogUserName As Primitive
        Get
            Return _loginDialogUserName
        End Get
        Set(value As Primitive)
            _loginDialogUserName = value
        End Set
    End Property

    Dim _loginDialogPassWord As String = "&Password :"
    Public Property T_LoginDialogPassWord As Primitive
        Get
            Return _loginDialogPassWord
        End Get
        Set(value As Primitive)
            _loginDialogPassWord = value
        End Set
    End Property

    Public Function AskForLoginCredentials() As Primitive
        Try
            ' Runs the login form through the graphics window's "InvokeWithReturn"; if that
            ' throws, the error is shown and empty text is returned.
            Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(AddressOf AskForLoginCredentialsInternal))
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        Return ""
    End Function

    Private Function AskForLoginCredentialsInternal() As Primitive
        Dim LoginBox As New LoginForm()
        LoginBox.Text = T_LoginDialogTitle
        LoginBox.UsernameLabel.Text = T_LoginDialogUserName
        LoginBox.PasswordLabel.Text = T_LoginDialogPassWord

        ' Shim presents the WPF graphics window as a Windows Forms owner so the form stays modal
        ' over it; the dialog result is ignored, so closing the form still returns whatever was
        ' typed.
        LoginBox.ShowDialog(New Shim(CType(Shapes_Internal.GetGWinInternal("_window"), Windows.Window)))

        ' Colons are removed from both fields so the single remaining colon splits them; for
        ' example user "a:b" with password "p:q" returns "ab:pq".
        Return LoginBox.UsernameTextBox.Text.Replace(":", "") & ":" & LoginBox.PasswordTextBox.Text.Replace(":", "")
    End Function

End Module

''' <summary>
''' Adapts a WPF Window to IWin32Window by exposing its native handle through WindowInteropHelper.
''' </summary>
Friend Class Shim
    Implements System.Windows.Forms.IWin32Window

    Public Sub New(ByVal owner As Window)
        Me.interopHelper = New System.Windows.Interop.WindowInteropHelper(owner)
    End Sub

    Private interopHelper As System.Windows.Interop.WindowInteropHelper

    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            ' Reads the handle at each access; it is zero if the window has no native handle yet.
            Return Me.interopHelper.Handle
        End Get
    End Property
End Class
