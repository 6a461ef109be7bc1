''' <summary>
''' The program's jobs, through frmMain as the program starts it: commands come as WM_COPYDATA
''' through the user32 stand-in, tweets come from a stand-in store that each test fills.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Each test sets its Pin and Answer and checks its SignInDialogs and MessageBoxes counts. It
    ''' is disposed with the test.
    ''' </summary>
    Private ReadOnly _Answers As DialogAnswers
    ''' <summary>
    ''' Every window made by NewClient, so that Dispose can close them all at the end.
    ''' </summary>
    Private ReadOnly _Clients As New List(Of ClientWindow)
    ''' <summary>
    ''' Stays Nothing until Start runs, which is why Dispose checks it.
    ''' </summary>
    Private _Main As frmMain

    Public Sub New()
        NewStore()
        _Answers = New DialogAnswers
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Settle runs first so that polls still under way end while the main window can still take
        ' their calls.
        Settle()
        _Answers.Dispose()
        If _Main IsNot Nothing Then
            ' As the tray menu's Exit does, else Mono's finalizer fails at the end of the run
            _Main.notMain.Visible = False
            _Main.Dispose()
        End If
        _Clients.ForEach(Sub(c) c.Dispose())
    End Sub

    ''' <summary>
    ''' Opens the main window and waits for the sign-in at start to end.
    ''' </summary>
    Private Sub Start(Optional ByVal SignedIn As Boolean = True)
        If SignedIn Then StoreTokens()
        _Main = New frmMain
        _Main.Show()
        ' An enabled Authenticate menu is taken as the sign that sign-in at start has ended. The
        ' assertion fails if Pump gives up before that.
        Assert.True(Pump(Function() _Main.mnuAuthorise.Enabled))
    End Sub

    Private Function NewClient() As ClientWindow
        Dim client As New ClientWindow
        client.Show()
        _Clients.Add(client)
        Return client
    End Function

    Private Sub Send(ByVal Command As String)
        ' Goes through SendStringToWindow as WM_COPYDATA, in ANSI with no terminator, just as a
        ' client program would send it.
        SendStringToWindow(CInt(_Main.Handle), Command)
    End Sub

    Private Function Feeds() As String
        ' Gives "" when no feed is listed, which the dropped-window test waits for.
        Return String.Join(",", _Main.lstUsers.Items.Cast(Of String))
    End Function

    Private Function WaitForFeeds(ByVal Expected As String) As String
        ' Pump's result is ignored so that a timeout still returns the real list, and the caller's
        ' Assert.Equal then shows what was listed.
        Pump(Function() Feeds() = Expected, 5)
        Return Feeds()
    End Function

    ''' <summary>
    ''' Lets the polls under way end while the window still takes their calls.
    ''' </summary>
    Private Sub Settle()
        ' The condition is never true, so Pump always runs its whole limit of 1 and processes the
        ' window's messages meanwhile.
        Pump(Function() False, 1)
    End Sub

    Private Sub CheckNow()
        ' Settling before the click keeps it from overlapping a poll under way. Settling after it
        ' lets the poll's results arrive before the test asserts.
        Settle()
        _Main.mnuCheckTweetsNow.PerformClick()
        Settle()
    End Sub

    <Fact>
    Public Sub Start_WritesTheDebugLogOnlyWithDebug()
        For Each debug As Boolean In {True, False}
            Dim folder As String = NewStore()
            ' The program runs as its own process under mono, so its start-up and its command line
            ' are the real ones. TMPDIR points its temporary folder at the new store folder, where
            ' the log is then looked for.
            Dim start As New ProcessStartInfo("mono", """" & GetType(frmMain).Assembly.Location & """" & If(debug, " /DEBUG", "")) With {.UseShellExecute = False}
            start.EnvironmentVariables("TMPDIR") = folder
            Using program As Process = Process.Start(start)
                ' The main window opens and asks for the PIN
                Dim asked As Boolean = Pump(Function() IO.File.Exists(IO.Path.Combine(folder, "authorize.html")), 30)
                ' Killed before the assertion so that a failure cannot leave the process running;
                ' otherwise it would keep waiting for a PIN.
                program.Kill()
                Assert.True(asked)
            End Using
            Dim log As String = IO.Path.Combine(folder, "AlriFen.log")
            Assert.Equal(debug, IO.File.Exists(log))
            If debug Then Assert.Matches("App started, command line : /DEBUG[\s\S]* Start \.ctor\s+\S+ \S+   Start ReadRegAccessTokens", IO.File.ReadAllText(log))
        Next
    End Sub

    <Fact>
    Public Sub SignIn_RightPinStoresTokensMinimisesAndPolls()
        Start(SignedIn:=False)

        Assert.Equal(1, _Answers.SignInDialogs)
        Assert.Equal("Ready", _Main.lblStatusPanel.Text)
        Assert.NotEqual("", Microsoft.Win32.Registry.GetValue(TWITTER_KEY, "AccessToken", ""))
        Assert.True(Pump(Function() Not _Main.Visible))
        Assert.True(_Main.notMain.Visible)
        Assert.True(_Main.tmrPoll.Enabled)
        ' The balloon is shown the first time only
        Assert.Equal(0, Microsoft.Win32.Registry.GetValue(TWITTER_KEY, "ShowBalloonTip", 1))
    End Sub

    <Fact>
    Public Sub SignIn_WrongPinFailsAndAuthenticateRunsItAgain()
        ' The stub's PIN always has seven digits, so "0" never matches and Authorize throws "The
        ' PIN is not the one shown".
        _Answers.Pin = Function() "0"
        Start(SignedIn:=False)
        Assert.Equal("Authentication failure", _Main.lblStatusPanel.Text)
        ' After a failed sign-in, Exit and Clear Log are still expected to work.
        Assert.True(_Main.mnuExit.Enabled And _Main.mnuClearLog.Enabled)

        _Answers.Pin = AddressOf ShownPin
        _Main.mnuAuthorise.PerformClick()
        Assert.Equal(2, _Answers.SignInDialogs)
        Assert.Equal("Ready", _Main.lblStatusPanel.Text)
    End Sub

    <Fact>
    Public Sub SignIn_WithStoredTokensAsksNothing()
        Start()
        ' With stored tokens the stub already counts as authorised, so Authenticate is expected to
        ' open no dialog.
        _Main.mnuAuthorise.PerformClick()

        Assert.Equal(0, _Answers.SignInDialogs)
        Assert.Equal("Ready", _Main.lblStatusPanel.Text)
    End Sub

    <Fact>
    Public Sub ResetCredentials_ClearsTokensAndAsksAgain()
        Start()
        ' A Nothing PIN makes the stub's Authorize throw "No PIN was entered", so the sign-in
        ' after the reset fails.
        _Answers.Pin = Function() Nothing
        _Main.mnuResetCredentials.PerformClick()

        Assert.Equal(1, _Answers.MessageBoxes)
        Assert.Equal(1, _Answers.SignInDialogs)
        Assert.Equal("Authentication failure", _Main.lblStatusPanel.Text)
        ' The next start is not signed in
        Assert.Equal("", New CTwitter().AccessToken)

        ' Signing in again gives the next start the new tokens, not ones left under the old per-user key
        Microsoft.Win32.Registry.SetValue(TWITTER_KEY.Replace("HKEY_LOCAL_MACHINE", "HKEY_CURRENT_USER"), "AccessToken", "old")
        _Answers.Pin = AddressOf ShownPin
        _Main.mnuAuthorise.PerformClick()
        Assert.Equal(Microsoft.Win32.Registry.GetValue(TWITTER_KEY, "AccessToken", ""), New CTwitter().AccessToken)
    End Sub

    <Fact>
    Public Sub AddFeed_ListsEachAccountOnceAndPollsAtOnce()
        Start()
        Dim client As ClientWindow = NewClient()
        AddItem("statuses.txt", 1, "alice", "hello")

        ' This send gives alice with an "@" and LastTweetID 0.
        Send("Action=AddFeed ScreenName=@alice NotifyHWND=" & client.HWND & " LastTweetID=0")
        ' The second send repeats alice without the "@", so a name listed once is expected.
        Send("Action=AddFeed ScreenName=alice NotifyHWND=" & client.HWND)
        ' With a space as terminator, GetStringSection2 gives "" for this ScreenName, because the
        ' space follows the "=" at once. The expected list has no entry for it.
        Send("Action=AddFeed ScreenName= NotifyHWND=" & client.HWND)
        ' Every value here is in quotes, which a Quoted read drops.
        Send("Action=""AddFeed"" ScreenName=""bob"" NotifyHWND=""" & client.HWND & """ LastTweetID=""0""")

        Assert.Equal("alice,bob", WaitForFeeds("alice,bob"))
        ' Only alice has an item, ID 1, above her LastTweetID of 0. So exactly one tweet is
        ' expected.
        Assert.True(Pump(Function() client.Received.Count = 1))
        Assert.Contains("TweetText=""hello""", client.Received(0))
    End Sub

    <Fact>
    Public Sub RemoveFeed_RemovesThatNameOfThatWindow()
        Start()
        Dim client As ClientWindow = NewClient()
        Send("Action=AddFeed ScreenName=alice NotifyHWND=" & client.HWND)
        Send("Action=AddFeed ScreenName=bob NotifyHWND=" & client.HWND)
        Assert.Equal("alice,bob", WaitForFeeds("alice,bob"))

        ' "@ALICE" is expected to remove alice, so the name matches without the "@" and in any
        ' case.
        Send("Action=RemoveFeed ScreenName=@ALICE NotifyHWND=" & client.HWND)
        ' Sent for a new window that owns no feeds, so bob, who belongs to the first window, is
        ' expected to stay.
        Send("Action=RemoveFeed ScreenName=bob NotifyHWND=" & NewClient().HWND)

        Assert.Equal("bob", WaitForFeeds("bob"))
    End Sub

    <Fact>
    Public Sub ClearAll_RemovesEveryFeedOfThatWindow()
        Start()
        Dim first As ClientWindow = NewClient(), second As ClientWindow = NewClient()
        Send("Action=AddFeed ScreenName=alice NotifyHWND=" & first.HWND)
        Send("Action=AddFeed ScreenName=bob NotifyHWND=" & first.HWND)
        Send("Action=AddFeed ScreenName=carol NotifyHWND=" & second.HWND)
        Assert.Equal("alice,bob,carol", WaitForFeeds("alice,bob,carol"))

        ' Only the first window's alice and bob go. Carol, of the second window, stays.
        Send("Action=ClearAll NotifyHWND=" & first.HWND)

        Assert.Equal("carol", WaitForFeeds("carol"))
    End Sub

    <Fact>
    Public Sub Poll_SendsEachNewTweetOnceWithItsImage()
        ' Ten requests a quarter hour with one feed gives a poll every 900000 ms / 10 = 90000 ms,
        ' as checked at the end.
        Microsoft.Win32.Registry.SetValue(TWITTER_KEY, "MaxTwitterRequestsPerQuarterHour", 10)
        Start()
        Dim client As ClientWindow = NewClient()
        Dim picture As String = IO.Path.Combine(Environment.GetEnvironmentVariable("LINQTOTWITTER_STORE"), "picture.jpg")
        IO.File.WriteAllText(picture, "picture")
        AddItem("statuses.txt", 1, "alice", "seen")
        AddItem("statuses.txt", 2, "alice", "a ""quote""")
        AddItem("statuses.txt", 3, "alice", "a picture", New Uri(picture).AbsoluteUri)
        AddItem("statuses.txt", 4, "bob", "not followed")

        ' With LastTweetID 1, alice's tweets 2 and 3 are new. Tweet 1 counts as seen and tweet 4
        ' is bob's.
        Send("Action=AddFeed ScreenName=alice NotifyHWND=" & client.HWND & " LastTweetID=1")
        Assert.True(Pump(Function() client.Received.Count = 2))
        CheckNow()
        ' Added between two checks, so tweet 5 must arrive alone as the third message, and 2 and 3
        ' must not be sent again.
        AddItem("statuses.txt", 5, "alice", "later")
        CheckNow()

        Assert.True(Pump(Function() client.Received.Count = 3))
        Assert.StartsWith("DataType=""Tweet"" Reference=""1"" ScreenName=""alice"" TweetID=""2""", client.Received(0))
        ' The text's double quotes are expected as {22} inside the message. So the quoted
        ' TweetText holds no quote that would end it early for a Quoted read.
        Assert.EndsWith("HasImage=""0"" TweetText=""a {22}quote{22}""", client.Received(0))
        ' Read the way a client would read it: a quoted value up to its closing quote.
        Dim image As String = GetStringSection2(client.Received(1), "ImageFilename", "=", False, " ", True)
        Assert.Contains("HasImage=""-1""", client.Received(1))
        Assert.Equal("picture", IO.File.ReadAllText(image))
        Assert.Contains("TweetID=""5""", client.Received(2))
        ' The log is expected to keep tweets in arrival order with the first at index 0, and with
        ' the text's quotes as they were.
        Assert.Equal(3, _Main.lstLog.Items.Count)
        Assert.EndsWith("alice : a ""quote""", CStr(_Main.lstLog.Items(0)))
        ' 1 feed at 10 requests a quarter hour
        Assert.Equal(90000, _Main.tmrPoll.Interval)
    End Sub

    <Fact>
    Public Sub Poll_DropsAFeedWhoseWindowIsGone()
        Start()
        Dim client As ClientWindow = NewClient()
        Send("Action=AddFeed ScreenName=alice NotifyHWND=" & client.HWND)
        Assert.Equal("alice", WaitForFeeds("alice"))

        client.Dispose()
        ' DoEvents lets the destroyed client window go before the check. The next poll is then
        ' expected to find it gone and drop alice.
        Application.DoEvents()
        CheckNow()

        Assert.Equal("", WaitForFeeds(""))
    End Sub

    <Fact>
    Public Sub ClearLogAndCopy_WorkOnRecentTweets()
        Start()
        Dim client As ClientWindow = NewClient()
        Dim rightClick As New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)
        ' OnMouseDown is protected, so it is called through reflection to fake a right click on
        ' the log.
        Dim onMouseDown As Reflection.MethodInfo = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        onMouseDown.Invoke(_Main.lstLog, {rightClick})
        ' Copy is expected to be disabled while the log is empty.
        Assert.False(_Main.mnuCopy.Enabled)
        _Main.cmsCopy.Close()

        AddItem("statuses.txt", 1, "alice", "hello")
        Send("Action=AddFeed ScreenName=alice NotifyHWND=" & client.HWND)
        Assert.True(Pump(Function() _Main.lstLog.Items.Count = 1))
        onMouseDown.Invoke(_Main.lstLog, {rightClick})
        Assert.True(_Main.mnuCopy.Enabled)
        _Main.mnuCopy.PerformClick()
        _Main.cmsCopy.Close()
        Assert.EndsWith(" : alice : hello", Clipboard.GetText())

        _Main.mnuClearLog.PerformClick()
        Assert.Equal(0, _Main.lstLog.Items.Count)
    End Sub

    <Fact>
    Public Sub TrayAndExit_RestoreAndQuitOnlyOnYes()
        Start()
        Dim notifyIcon As Type = GetType(NotifyIcon)
        ' A left click on the tray icon is faked through NotifyIcon's protected OnMouseUp. It is
        ' expected to show the window and hide the icon.
        notifyIcon.GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(_Main.notMain, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Assert.True(_Main.Visible)
        Assert.False(_Main.notMain.Visible)
        _Main.Hide()
        notifyIcon.GetMethod("OnBalloonTipClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(_Main.notMain, {EventArgs.Empty})
        Assert.True(_Main.Visible)
        _Main.Hide()
        _Main.notMain.ContextMenu.MenuItems(0).PerformClick()
        Assert.True(_Main.Visible)

        _Answers.Answer = "No"
        _Main.Close()
        ' With "No" given, the window's Close and the Exit menu each ask once, which makes two
        ' message boxes, and the window is left open.
        _Main.mnuExit.PerformClick()
        Assert.Equal(2, _Answers.MessageBoxes)
        Assert.False(_Main.IsDisposed)

        ' No from the tray's Exit leaves the tray icon to restore the window
        _Main.WindowState = FormWindowState.Minimized
        Assert.True(Pump(Function() _Main.notMain.Visible))
        _Main.notMain.ContextMenu.MenuItems(1).PerformClick()
        Assert.Equal(3, _Answers.MessageBoxes)
        Assert.True(_Main.notMain.Visible)

        _Answers.Answer = "Yes"
        _Main.notMain.ContextMenu.MenuItems(1).PerformClick()
        ' "Yes" from the tray's Exit asks one more time and is expected to dispose the main
        ' window.
        Assert.Equal(4, _Answers.MessageBoxes)
        Assert.True(_Main.IsDisposed)
    End Sub
End Class
