Imports LinqToTwitter
Imports System.Text

Public Class CTwitter

#Region "Constants"
    Private Const C_CONSUMER_KEY As String = "YOUR_CONSUMER_KEY"
    Private Const C_CONSUMER_KEY_SECRET As String = "YOUR_CONSUMER_SECRET"
    Private Const C_TWITTER_BASEURL As String = "https://api.twitter.com/1/"
    Private Const C_TWITTER_SEARCHURL As String = "https://search.twitter.com/"

    ' Twitter access token
    Private Const TWITTER_ACCESS_LEGACY_REG As String = "HKEY_CURRENT_USER\Software\PrinoVik\Myriad News v4\Capture\Twitter"
    Private Const TWITTER_ACCESS_REG As String = "HKEY_LOCAL_MACHINE\Software\PrinoVik\Myriad News v4\Capture\Twitter"

#End Region

#Region "Member variables"
    Private _AccessToken As String = ""
    Private _OAuthToken As String = ""
    Private msLastError As New StringBuilder("")
    Private _TwitterAuthoriser As PinAuthorizer
    Private _TwitterContext As TwitterContext
    Private _BrowserForm As frmBrowser

    ''' <summary>
    ''' When True, GetTweetsSinceID also appends direct messages from the same user.
    ''' </summary>
    Public RetrieveDirectMessages As Boolean = False
#End Region

    ''' <summary>
    ''' Post a tweet 
    ''' </summary>
    ''' <param name="strTweet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PostTweet(ByRef strTweet As String) As Boolean
        Dim strProgress As String = " Tweet: " & strTweet
        ___PSDebug.EnterMethod(strProgress)

        Try
            ' A fresh context is built on each call from the current authoriser, so a
            ' re-authorisation takes effect on the next request.
            _TwitterContext = New TwitterContext(_TwitterAuthoriser)

            StatusExtensions.UpdateStatus(_TwitterContext, strTweet, True)

            strProgress = "Tweet posted"
            ___PSDebug.Append(strProgress, DebugMode.Normal, DebugIndent.Outdent)
            PostTweet = True
        Catch ex As Exception
            Dim strInnerMessage As String = ""
            If ex.InnerException IsNot Nothing Then strInnerMessage = ex.InnerException.Message
            msLastError.Clear()
            ' The inner part is empty when there is no inner exception, leaving the message
            ' followed by " : ".
            msLastError.Append(ex.Message & " : " & strInnerMessage)
            strProgress = "Error posting Tweet - " & ex.Message & "(" & strInnerMessage & ")"
            ___PSDebug.Append(strProgress, DebugMode.Normal, DebugIndent.Outdent)
            PostTweet = False
        End Try

        ___PSDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Return the last tweet
    ''' http://code.msdn.microsoft.com/LINQ-to-Twitter-57204c24
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLatestTweet(ByVal UserName As String) As QuareraTweet

        Dim strProgress As String = "For " & UserName
        ___PSDebug.EnterMethod(strProgress)

        GetLatestTweet = New QuareraTweet

        Try
            _TwitterContext = New TwitterContext(_TwitterAuthoriser)

            Dim results = From tw In _TwitterContext.Status
                          Where tw.Type = StatusType.User And tw.Count = 1 And tw.ScreenName = UserName And
                          tw.IncludeEntities = True And tw.IncludeRetweets = True

            ' Count = 1 asks for a single status. If none comes back, the result is an empty
            ' QuareraTweet with Text Nothing.
            For Each tweet In results
                Dim QuareraTweet As New QuareraTweet
                QuareraTweet.DateCreated = tweet.CreatedAt.ToLocalTime
                QuareraTweet.Text = tweet.Text
                QuareraTweet.User = tweet.ScreenName
                QuareraTweet.ID = tweet.StatusID
                GetLatestTweet = QuareraTweet
            Next

            strProgress = "Got Tweet : " & GetLatestTweet.Text
            ___PSDebug.Append(strProgress)
        Catch ex As Exception
            msLastError.Clear()
            msLastError.Append(ex.Message)
            strProgress = "Error getting Tweet : " & ex.Message
            ___PSDebug.Append(strProgress)
        End Try

        ___PSDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Get the last direct message
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLatestDirectMessage(ByVal UserName As String) As QuareraTweet

        ' Any failure reaches the caller because there is no handler.
        _TwitterContext = New TwitterContext(_TwitterAuthoriser)
        Dim DMs As List(Of DirectMessage) = (From dm In _TwitterContext.DirectMessage
                          Where dm.Count = 1 And dm.Type = DirectMessageType.SentTo And dm.IncludeEntities = True And
                                dm.SenderScreenName = UserName).ToList
        GetLatestDirectMessage = New QuareraTweet
        If DMs.Count = 1 Then
            Dim QuareraTweet As New QuareraTweet
            QuareraTweet.DateCreated = DMs(0).CreatedAt.ToLocalTime
            QuareraTweet.Text = DMs(0).Text
            QuareraTweet.User = DMs(0).SenderScreenName
            QuareraTweet.ID = DMs(0).ID

            GetLatestDirectMessage = QuareraTweet
        End If

    End Function

    ''' <summary>
    ''' Get all the tweets for a user since the specified tweet
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="TweetID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTweetsSinceID(ByVal UserName As String, ByVal TweetID As String) As List(Of QuareraTweet)

        Dim strProgress As String = "For " & UserName
        ___PSDebug.EnterMethod(strProgress)

        Dim QuareraTweets As New List(Of QuareraTweet)

        Try
            ___PSDebug.Append("Creating context")
            _TwitterContext = New TwitterContext(_TwitterAuthoriser)
            Dim SinceId As Decimal
            ' An ID that does not parse becomes 0, which sets no lower bound and returns every
            ' status the query yields.
            If Not Decimal.TryParse(TweetID, SinceId) Then
                SinceId = 0D
            End If

            ___PSDebug.Append("Retrieving Tweets")
            Dim results = From tw In _TwitterContext.Status
                          Where tw.Type = StatusType.User And tw.IncludeRetweets = True And
                          tw.IncludeEntities = True And tw.ScreenName = UserName And
                          CDec(tw.StatusID) > SinceId
                          Order By tw.CreatedAt Ascending

            ___PSDebug.Append("Enumerating Tweets")
            For Each tweet In results
                Dim QuareraTweet As New QuareraTweet
                QuareraTweet.DateCreated = tweet.CreatedAt.ToLocalTime
                QuareraTweet.Text = tweet.Text
                QuareraTweet.User = tweet.ScreenName
                ' ID -> String for now
                QuareraTweet.ID = tweet.StatusID
                ___PSDebug.Append("Got Tweet : " & QuareraTweet.Text)

                ___PSDebug.Append("Enumerating Media URLs")
                Dim SearchResults As List(Of MediaEntity) = tweet.Entities.MediaEntities
                ' Only the first photo entity is used. LocalImagePath stays Nothing when the tweet
                ' has no photo, and is "" when the extension is unsupported or the download fails.
                For Each res As MediaEntity In SearchResults
                    If res.Type.ToUpper = "PHOTO" Then
                        QuareraTweet.LocalImagePath = GetImage(res.MediaUrl)
                        ___PSDebug.Append("Found image : " & QuareraTweet.LocalImagePath)
                        Exit For
                    End If
                Next

                QuareraTweets.Add(QuareraTweet)
            Next

            ' For some reason, Twitter wont send a direct message from an account
            ' to itself.  This is a problem during testing because the posted
            ' article goes out of an account, and we expected to receive it back
            ' on the same account via direct message.  So this is just to allow
            ' testing.

            If RetrieveDirectMessages Then
                Dim DirectMessageTweets As List(Of QuareraTweet) = GetDirectMessages(UserName, TweetID)
                ' Direct messages are appended after all tweets rather than merged by date.
                QuareraTweets.AddRange(DirectMessageTweets)
            End If

        Catch ex As Exception
            ' On failure the returned list holds whatever was added before the error, and
            ' LastError holds the message.
            msLastError.Clear()
            msLastError.Append(ex.Message)
            strProgress = "Error getting Tweets : " & ex.Message
            ___PSDebug.Append(strProgress)
        End Try

        ___PSDebug.ExitMethod()
        Return QuareraTweets
    End Function

    ''' <summary>
    ''' Retrieve the direct messages for the specifed user
    ''' Source : http://code.msdn.microsoft.com/LINQ-to-Twitter-57204c24
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="SinceTweetID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDirectMessages(ByVal UserName As String, ByVal SinceTweetID As String) As List(Of QuareraTweet)
        Dim QuareraTweets As New List(Of QuareraTweet)

        ' When called from GetTweetsSinceID, an exception here is caught there, and the tweets
        ' already gathered are returned without any messages.
        _TwitterContext = New TwitterContext(_TwitterAuthoriser)
        Dim DMs As List(Of DirectMessage) = (From dm In _TwitterContext.DirectMessage
                                             Where dm.Type = DirectMessageType.SentTo And dm.IncludeEntities = True And
                                                     dm.SenderScreenName = UserName And dm.SinceID > SinceTweetID
                                             Order By dm.CreatedAt Ascending).ToList

        ' Convert to QuareraTweet
        Dim QuareraTweet As QuareraTweet
        For Each dm As DirectMessage In DMs
            QuareraTweet = New QuareraTweet
            QuareraTweet.DateCreated = dm.CreatedAt.ToLocalTime
            QuareraTweet.Text = dm.Text
            QuareraTweet.User = dm.SenderScreenName
            QuareraTweet.ID = dm.ID
            QuareraTweets.Add(QuareraTweet)
        Next

        Return QuareraTweets
    End Function

#Region "Reg Access"
    ''' <summary>
    ''' Write the access tokens back out to the registry
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteRegAccessTokens()


        Dim strProgress As String = "Token:****, OAuthToken:****"
        ___PSDebug.EnterMethod(strProgress)

        ' Tokens are written only to the machine-wide key, which is read first.
        My.Computer.Registry.SetValue(TWITTER_ACCESS_REG, "AccessToken", _AccessToken)
        My.Computer.Registry.SetValue(TWITTER_ACCESS_REG, "OAuthToken", _OAuthToken)

        ___PSDebug.ExitMethod()
    End Sub

    Private Sub ReadRegAccessTokens()
        ___PSDebug.EnterMethod()

        ' Check the registry for the access token
        _AccessToken = My.Computer.Registry.GetValue(TWITTER_ACCESS_REG, "AccessToken", "") & ""
        ' The machine-wide key, where tokens are saved, is read first, and the per-user legacy key
        ' is consulted only for a token that is missing or blank there. Appending "" turns the
        ' Nothing returned for an absent key into an empty string.
        _OAuthToken = My.Computer.Registry.GetValue(TWITTER_ACCESS_REG, "OAuthToken", "") & ""
        If String.IsNullOrEmpty(_AccessToken.Trim) Then
            _AccessToken = My.Computer.Registry.GetValue(TWITTER_ACCESS_LEGACY_REG, "AccessToken", "") & ""
        End If
        If String.IsNullOrEmpty(_OAuthToken.Trim) Then
            _OAuthToken = My.Computer.Registry.GetValue(TWITTER_ACCESS_LEGACY_REG, "OAuthToken", "") & ""
        End If

        ___PSDebug.ExitMethod()
    End Sub
#End Region

    ''' <summary>
    ''' Download the specified image to a temp file and rename to the original image name
    ''' </summary>
    ''' <param name="MediaURL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetImage(ByRef MediaURL As String) As String

        If String.IsNullOrEmpty(MediaURL) Then Return ""

        ___PSDebug.EnterMethod(MediaURL)
        Dim strProgress As String
        Dim bValidExtension As Boolean = False
        Dim sValidExtensions As List(Of String) = New List(Of String)
        sValidExtensions.Add(".gif")
        sValidExtensions.Add(".bmp")
        sValidExtensions.Add(".jpg")
        sValidExtensions.Add(".jpeg")
        sValidExtensions.Add(".png")

        For nExtIndex = 0 To sValidExtensions.Count - 1
            ' The URL must end with one of the listed extensions, compared in lower case. A URL
            ' with anything after the extension, such as a query string, is rejected and "" is
            ' returned.
            If MediaURL.ToLower.EndsWith(sValidExtensions(nExtIndex)) Then
                bValidExtension = True
                Exit For
            End If
        Next
        If Not bValidExtension Then
            strProgress = "(Unsupported file extension)"
            ___PSDebug.ExitMethod(strProgress)
            Return ""
        End If

        Dim WebClient As New System.Net.WebClient
        Dim FileName As String, NewFileName As String, LocalPath As String = ""

        ' GetTempFileName creates an empty file, which DownloadFile then overwrites.
        FileName = My.Computer.FileSystem.GetTempFileName()
        Try
            strProgress = "Downloading to " & FileName
            ___PSDebug.Append(strProgress)
            WebClient.DownloadFile(MediaURL, FileName)
            strProgress = "Downloaded OK"
            ___PSDebug.Append(strProgress)
            NewFileName = My.Computer.FileSystem.GetFileInfo(FileName).Name
            ' GetTempFileName returns a name ending in ".tmp". Dropping those four characters and
            ' adding the URL's own extension turns, for example, "tmp3F2.tmp" into "tmp3F2.jpg".
            NewFileName = Left(NewFileName, NewFileName.Length - 4)
            NewFileName = NewFileName & MediaURL.Substring(MediaURL.LastIndexOf("."c))
            My.Computer.FileSystem.RenameFile(FileName, NewFileName)

            ' RenameFile takes a bare name, so the full path is rebuilt from the directory of the
            ' original temp file.
            LocalPath = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName
            If LocalPath.EndsWith("\") = False Then LocalPath = LocalPath & "\"
            LocalPath = LocalPath & NewFileName
        Catch ex As Exception
            msLastError.Clear()
            msLastError.Append(ex.Message)
            strProgress = "Error downloading file : " & ex.Message
            ___PSDebug.Append(strProgress)
            LocalPath = ""
            IO.File.Delete(FileName)
        End Try
        WebClient.Dispose()

        ___PSDebug.ExitMethod(LocalPath)
        Return LocalPath
    End Function

#Region "Authorisation Stuff"
    ''' <summary>
    ''' Authorise the provider
    ''' </summary>
    ''' <param name="ReAuthorise">Indicates to force the user to go through the authorisation process</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Authorise(Optional ReAuthorise As Boolean = False) As Boolean
        ___PSDebug.EnterMethod()

        If ReAuthorise Then
            ' Tokens must be cleared before CreateAuthoriser, which copies them into the new
            ' credentials, so the PIN flow starts from empty tokens.
            _AccessToken = ""
            _OAuthToken = ""
            CreateAuthoriser()
        End If

        If Not _TwitterAuthoriser.IsAuthorized Then
            Dim strProgress As String = "Authorising..."
            ___PSDebug.Append(strProgress)
            Try
                _TwitterAuthoriser.Authorize()
            Catch ex As Exception
                msLastError.Clear()
                msLastError.Append(ex.Message)
                strProgress = "Authorisation error : " & ex.Message
                ___PSDebug.Append(strProgress)
                strProgress = "Finish Authorise"
                ___PSDebug.Append(strProgress, DebugMode.Normal, DebugIndent.Outdent)

                Return False
            End Try

            ' Now save off for next time
            strProgress = "Authorised"
            ___PSDebug.Append(strProgress)
            ' Tokens are taken from the authoriser and saved only after Authorize returns without
            ' an exception.
            _AccessToken = _TwitterAuthoriser.Credentials.AccessToken
            _OAuthToken = _TwitterAuthoriser.Credentials.OAuthToken

            strProgress = "Saving reg tokens"
            ___PSDebug.Append(strProgress)
            WriteRegAccessTokens()
        End If

        ___PSDebug.ExitMethod()
        Return _TwitterAuthoriser.IsAuthorized
    End Function

    ''' <summary>
    ''' Now set the callbacks so that we can make the user confirm
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ___PSDebug.EnterMethod()

        ' Try to read the registry tokens
        ReadRegAccessTokens()

        _BrowserForm = New frmBrowser

        ' This must follow ReadRegAccessTokens because the credentials are built from the fields
        ' it fills. The single browser form is reused by every later authorisation.
        CreateAuthoriser()

        ___PSDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' This must be called for re-authorisation
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateAuthoriser()
        ___PSDebug.EnterMethod()

        ' Set Consumer key/secret
        _TwitterAuthoriser = New PinAuthorizer()
        _TwitterAuthoriser.UseCompression = True
        Dim strProgress As String = "Setting credentials"
        ___PSDebug.Append(strProgress)
        _TwitterAuthoriser.Credentials = New InMemoryCredentials() With {.ConsumerKey = C_CONSUMER_KEY, .ConsumerSecret = C_CONSUMER_KEY_SECRET, .OAuthToken = _OAuthToken, .AccessToken = _AccessToken}

        ' Setting the URLs as a matter of procedure
        _TwitterAuthoriser.OAuthAccessTokenUrl = "https://api.twitter.com/oauth/access_token"
        _TwitterAuthoriser.OAuthAuthorizeUrl = "https://api.twitter.com/oauth/authorize"
        _TwitterAuthoriser.OAuthRequestTokenUrl = "https://api.twitter.com/oauth/request_token"
        _TwitterAuthoriser.GoToTwitterAuthorization = Sub(pagelink)
                                                          _BrowserForm.NavigateTo(pagelink)
                                                          ' ShowDialog blocks until the user closes the form,
                                                          ' so GetPin runs only after a PIN has been entered
                                                          ' or the form cancelled.
                                                          _BrowserForm.ShowDialog()
                                                      End Sub

        _TwitterAuthoriser.GetPin = Function()
                                        ' If the user clicked cancel, cancel the whole download.  Returning an empty string will cause LinqToTwitter to throw an error
                                        If _BrowserForm IsNot Nothing Then
                                            If _BrowserForm.Cancelled Then Return ""
                                            Return _BrowserForm.txtPIN.Text
                                        Else
                                            Return ""
                                        End If
                                    End Function

        ___PSDebug.ExitMethod()
    End Sub

    Public ReadOnly Property LastError As String
        Get
            ' The buffer is cleared only when a new error is recorded, so after a later successful
            ' call this can still return an older message.
            Return msLastError.ToString
        End Get
    End Property

    Public Property AccessToken As String
        Get
            Return _AccessToken
        End Get
        Set(value As String)
            ' Only the field changes. The current authoriser keeps the credentials it was built
            ' with, and nothing is written to the registry.
            _AccessToken = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A value type, so copies are independent. ID and User are both strings, and every method here
    ''' converts DateCreated to local time before storing it.
    ''' </summary>
    Public Structure QuareraTweet
        Dim ID, User As String, DateCreated As DateTime, Text As String, LocalImagePath As String
    End Structure
End Class
