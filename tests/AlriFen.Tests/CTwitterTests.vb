''' <summary>
''' CTwitter's public calls, signed in, against a stand-in store that each test fills.
''' </summary>
Public Class CTwitterTests

    ''' <summary>
    ''' Runs before every test, since xUnit makes a new instance of the class for each one.
    ''' </summary>
    Public Sub New()
        NewStore()
        StoreTokens()
    End Sub

    <Fact>
    Public Sub PostTweet_PostsAsTheSignedInAccountAndFailsSignedOut()
        Dim twitter As New CTwitter
        Assert.True(twitter.PostTweet("hello"))
        ' The stub posts under LINQTOTWITTER_SCREENNAME, else under the login name. So reading the
        ' tweet back as "me" needs that variable to be "me".
        Assert.Equal("hello", twitter.GetLatestTweet("me").Text)

        ' An empty AccessToken makes the stub's IsAuthorized false. UpdateStatus then throws "Not
        ' signed in", so PostTweet is expected to give False and keep that message in LastError.
        Microsoft.Win32.Registry.SetValue(TWITTER_KEY, "AccessToken", "")
        Dim signedOut As New CTwitter
        Assert.False(signedOut.PostTweet("again"))
        Assert.StartsWith("Not signed in", signedOut.LastError)
    End Sub

    <Fact>
    Public Sub GetLatestTweet_ReturnsThatAccountsNewestWithItsID()
        AddItem("statuses.txt", 1, "alice", "first")
        AddItem("statuses.txt", 2, "alice", "second")
        AddItem("statuses.txt", 3, "bob", "other")

        ' The stub's answer for alice holds IDs 2 and 1, newest first, and leaves out bob's 3. So
        ' the latest is 2.
        Dim latest As CTwitter.QuareraTweet = New CTwitter().GetLatestTweet("alice")

        Assert.Equal("2", latest.ID)
        Assert.Equal("second", latest.Text)
        Assert.Equal("alice", latest.User)
    End Sub

    <Fact>
    Public Sub GetLatestDirectMessage_ReturnsTheNewestFromThatAccount()
        AddItem("directmessages.txt", 1, "alice", "first")
        AddItem("directmessages.txt", 2, "alice", "second")
        AddItem("directmessages.txt", 3, "bob", "other")

        Dim latest As CTwitter.QuareraTweet = New CTwitter().GetLatestDirectMessage("alice")

        Assert.Equal("2", latest.ID)
        Assert.Equal("second", latest.Text)
    End Sub

    <Fact>
    Public Sub GetTweetsSinceID_ReturnsTheLaterTweetsInDateOrderThenTheMessages()
        ' Added out of ID order because the stub sorts by ID itself. Against SinceID 1 it answers
        ' 4 then 2, and drops 1 from both files.
        AddItem("statuses.txt", 4, "alice", "newer")
        AddItem("statuses.txt", 1, "alice", "seen")
        AddItem("statuses.txt", 2, "alice", "new")
        AddItem("directmessages.txt", 1, "alice", "seen message")
        AddItem("directmessages.txt", 3, "alice", "message")
        Dim twitter As New CTwitter With {.RetrieveDirectMessages = True}

        Dim tweets As List(Of CTwitter.QuareraTweet) = twitter.GetTweetsSinceID("alice", "1")

        ' The tweets are expected as 2 then 4, the reverse of the stub's newest-first answer. The
        ' message 3 is expected after both of them, even though its ID lies between them.
        Assert.Equal({"new", "newer", "message"}, tweets.Select(Function(t) t.Text))
        Assert.Equal({"2", "4", "3"}, tweets.Select(Function(t) t.ID))
    End Sub

    <Fact>
    Public Sub GetImage_SavesThePictureWithTheUrlExtensionOnly()
        Dim picture As String = IO.Path.Combine(Environment.GetEnvironmentVariable("LINQTOTWITTER_STORE"), "picture.PNG")
        IO.File.WriteAllText(picture, "picture")
        Dim twitter As New CTwitter

        Dim saved As String = twitter.GetImage(New Uri(picture).AbsoluteUri)
        Assert.EndsWith(".PNG", saved)
        Assert.Equal("picture", IO.File.ReadAllText(saved))

        ' The same file with a query string after its extension is expected to give an empty
        ' result rather than a saved file.
        Assert.Equal("", twitter.GetImage(New Uri(picture).AbsoluteUri & "?size=large"))
    End Sub
End Class
