' Stand-in for LinqToTwitter's credentials and PIN authorizer, and for Twitter's sign-in page:
' the page is a file in the store folder that shows a random PIN.

Public Class InMemoryCredentials
    Public Property ConsumerKey As String
    Public Property ConsumerSecret As String
    Public Property OAuthToken As String
    Public Property AccessToken As String
End Class

Public Class PinAuthorizer
    Public Property UseCompression As Boolean
    Public Property Credentials As InMemoryCredentials
    Public Property OAuthRequestTokenUrl As String
    Public Property OAuthAuthorizeUrl As String
    Public Property OAuthAccessTokenUrl As String
    Public Property GoToTwitterAuthorization As Action(Of String)
    Public Property GetPin As Func(Of String)

    Public ReadOnly Property IsAuthorized As Boolean
        Get
            Return Not String.IsNullOrEmpty(Credentials.OAuthToken) AndAlso Not String.IsNullOrEmpty(Credentials.AccessToken)
        End Get
    End Property

    ''' <summary>
    ''' Shows a page with a new PIN, asks for it, and on the right one puts new tokens into
    ''' Credentials.
    ''' </summary>
    Public Sub Authorize()
        Dim pin As String = New Random().Next(1000000, 10000000).ToString
        Dim page As String = IO.Path.Combine(TwitterStore.Folder, "authorize.html")
        IO.File.WriteAllText(page, "<html><body><p>Enter this PIN to sign in:</p><p>PIN: " & pin & "</p></body></html>")
        GoToTwitterAuthorization.Invoke(New Uri(page).AbsoluteUri)

        Dim entered As String = GetPin.Invoke()
        If String.IsNullOrEmpty(entered) Then Throw New Exception("No PIN was entered")
        If entered.Trim <> pin Then Throw New Exception("The PIN is not the one shown")
        Credentials.OAuthToken = Guid.NewGuid.ToString("N")
        Credentials.AccessToken = Guid.NewGuid.ToString("N")
    End Sub
End Class
