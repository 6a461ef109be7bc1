''' <summary>
''' What the tests share: a fresh store and registry, the message loop, and a few words of the
''' program's own registry key.
''' </summary>
Public Module TestSupport
    Public Const TWITTER_KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\PrinoVik\Myriad News v4\Capture\Twitter"

    ''' <summary>
    ''' A new empty store folder for the stand-in service, and no stored tokens.
    ''' </summary>
    Public Function NewStore() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName)
        IO.Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("LINQTOTWITTER_STORE", folder)
        Environment.SetEnvironmentVariable("LINQTOTWITTER_SCREENNAME", "me")
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\PrinoVik", False)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\PrinoVik", False)
        Return folder
    End Function

    Public Sub StoreTokens()
        Microsoft.Win32.Registry.SetValue(TWITTER_KEY, "AccessToken", "access")
        Microsoft.Win32.Registry.SetValue(TWITTER_KEY, "OAuthToken", "oauth")
    End Sub

    ''' <summary>
    ''' Adds an item as another account would; the ID also orders the times.
    ''' </summary>
    Public Sub AddItem(ByVal FileName As String, ByVal ID As Integer, ByVal ScreenName As String, ByVal Text As String, Optional ByVal MediaUrl As String = "")
        IO.File.AppendAllText(IO.Path.Combine(Environment.GetEnvironmentVariable("LINQTOTWITTER_STORE"), FileName),
                              String.Join(vbTab, ID, ScreenName, New DateTime(2026, 1, 1).AddMinutes(ID).ToString("yyyy-MM-ddTHH:mm:ssZ"), Text, MediaUrl) & vbLf)
    End Sub

    ''' <summary>
    ''' The PIN that the stand-in's sign-in page shows.
    ''' </summary>
    Public Function ShownPin() As String
        Dim page As String = IO.File.ReadAllText(IO.Path.Combine(Environment.GetEnvironmentVariable("LINQTOTWITTER_STORE"), "authorize.html"))
        Return Text.RegularExpressions.Regex.Match(page, "PIN: (\d+)").Groups(1).Value
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds or the time is up.
    ''' </summary>
    Public Function Pump(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        Dim until As DateTime = Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return Condition()
    End Function
End Module

''' <summary>
''' Answers the program's dialogs as they open: the sign-in dialog with the PIN that Pin gives
''' (Nothing: the right PIN, then Cancel), and a message box with the button named by Answer.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable

    Public Pin As Func(Of String) = AddressOf ShownPin
    Public Answer As String = "Yes"
    Public SignInDialogs As Integer
    Public MessageBoxes As Integer
    Private WithEvents _Timer As New Timer With {.Interval = 100, .Enabled = True}

    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList
            If Not form.Visible Then Continue For
            Dim signIn As frmBrowser = TryCast(form, frmBrowser)
            If signIn IsNot Nothing Then
                SignInDialogs += 1
                Dim value As String = Pin()
                If value Is Nothing Then
                    signIn.txtPIN.Text = ShownPin()
                    signIn.btnCancel.PerformClick()
                Else
                    signIn.txtPIN.Text = value
                    signIn.btnOK.PerformClick()
                End If
            ElseIf form.GetType.Name = "MessageBoxForm" Then
                MessageBoxes += 1
                form.Controls.OfType(Of Button).First(Function(b) b.Text = Answer).PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Timer.Dispose()
    End Sub
End Class

''' <summary>
''' Stands for the capture client's window: keeps each WM_COPYDATA payload that reaches it.
''' </summary>
Public Class ClientWindow
    Inherits Form

    Public ReadOnly Received As New List(Of String)

    Public ReadOnly Property HWND As Integer
        Get
            Return CInt(Handle)
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H4A Then Received.Add(Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(m.LParam, 2 * IntPtr.Size), Marshal.ReadInt32(m.LParam, IntPtr.Size)))
        MyBase.WndProc(m)
    End Sub
End Class
