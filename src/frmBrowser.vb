''' <summary>
''' The sign-in dialog: shows the page that gives the PIN, and takes the PIN.
''' </summary>
Public Class frmBrowser

    ''' <summary>
    ''' True unless the dialog was closed with OK.
    ''' </summary>
    Public Cancelled As Boolean = True

    Public Sub NavigateTo(ByVal Link As String)
        txtPIN.Text = ""
        Cancelled = False
        wbBrowser.Navigate(Link)
    End Sub

    Private Sub frmBrowser_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Cancelled = Me.DialogResult <> DialogResult.OK
    End Sub
End Class
