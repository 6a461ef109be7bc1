' Runs as a tray window that takes feed requests from other windows through WM_COPYDATA, polls the
' named Twitter accounts on a timer, and sends each new tweet back to the requesting window as a
' string of key="value" pairs. Load turns on tmrAuthorise, whose tick calls Authorise; only a
' successful authorisation turns on tmrPoll. AddTwitterFeed and RemoveTwitterFeed edit
' _TwitterFeeds and reset the poll interval. Each poll tick starts a background thread that reads
' a snapshot of that list under a SyncLock on _Twitter. Tweets go back to each feed's window, and
' UI updates from that thread are marshalled back through Invoke.
Imports LinqToTwitter
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Public Class frmMain

#Region " Windows API Calls and variables "

    ''' <summary>
    ''' Standard Windows message number for WM_COPYDATA, the only message WndProc acts on.
    ''' </summary>
    Const WM_COPYDATA As Integer = &H4A

    ''' <summary>
    ''' Fields are kept in the native order (dwData, cbData, lpData) so Marshal.PtrToStructure can
    ''' read the struct that the sender's lParam points to.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure
#End Region

    ''' <summary>
    ''' Sent as the Reference field of every tweet message built in PostTweetToWindow.
    ''' </summary>
    Const TWITTER_POLL_REF = 1
    ''' <summary>
    ''' Registry path under HKEY_LOCAL_MACHINE holding the request limit, the balloon flag and the
    ''' stored tokens.
    ''' </summary>
    Const TWITTER_ACCESS_REG = "SOFTWARE\PrinoVik\Myriad News v4\Capture\Twitter"

    ''' <summary>
    ''' Each entry pairs a screen name with the window handle to notify, so the same name may appear
    ''' once per window. It is edited on the UI thread and read as a snapshot by the poll thread.
    ''' </summary>
    Dim _TwitterFeeds As List(Of CTwitterPoll)
    Dim _Twitter As CTwitter
    Dim _Authorised As Boolean = False
    ''' <summary>
    ''' Set and cleared by PollTwitterThread and read by tmrPoll_Tick on the UI thread, so ticks
    ''' that arrive while a poll is running are skipped.
    ''' </summary>
    Dim _Busy As Boolean = False
    Dim _RequestingAuth As Boolean = False

    '== Status Bar Text ==
    Const TEXT_NOFEEDS = "Ready"
    Const TEXT_IDLE = "Waiting..."
    Const TEXT_CHECK = "Checking..."
    Const TEXT_AUTH = "Authenticating..."
    Const TEXT_AUTHFAIL = "Authentication failure"

    ''' <summary>
    ''' Only a close started by the user asks for confirmation. Closes for any other reason,
    ''' including the one Application.Exit raises, go ahead without a prompt.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ___PSDebug.Append("Start Closing Main Window", DebugMode.Normal, DebugIndent.Indent)

        If e.CloseReason = CloseReason.UserClosing Then
            If MsgBox("Are you sure you wish to quit this application ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                ___PSDebug.Append("Exiting application", DebugMode.Normal, DebugIndent.Outdent)
                Application.Exit()
            Else
                ___PSDebug.Append("User cancelled", DebugMode.Normal, DebugIndent.None)
                e.Cancel = True
            End If
        End If
        ___PSDebug.Append("Finish Closing Main Window", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Builds the command line for the debug log and turns on debug mode when any argument is
    ''' exactly "/DEBUG" (case-sensitive). It sets up the tray menu, locks the menus, and then
    ''' leaves authorisation to tmrAuthorise so it runs after the form has loaded.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ctxMenu As ContextMenu
        Dim args As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

        Dim debug As Boolean = False
        Dim arg As String
        Dim argstr As New Text.StringBuilder("")
        Dim a As Integer
        For a = 0 To args.Count - 1

            arg = args.Item(a)

            argstr.Append(arg & " ")

            '== Is the debug argument present ? ==
            If arg = "/DEBUG" Then debug = True

        Next

        ' The form's own window handle is stored as text in a hidden menu item.
        mnuHWND.Text = CInt(Me.Handle)
        mnuHWND.Visible = False

        '== Enable Debug Mode ==
        ___PSDebug.InitDebug("", debug)
        ___PSDebug.Append("App started, command line : " & argstr.ToString, DebugMode.Normal, DebugIndent.None)

        notMain.Text = My.Application.Info.Title
        ctxMenu = New ContextMenu
        ctxMenu.MenuItems.Add(New MenuItem("Open " & My.Application.Info.Title, Sub() RestoreWindow()))
        ' Tray Exit goes through mnuExit_Click, so it asks the same confirmation question.
        ctxMenu.MenuItems.Add(New MenuItem("Exit", Sub()
                                                       mnuExit_Click(Me, EventArgs.Empty)
                                                   End Sub))

        notMain.ContextMenu = ctxMenu

        '== Disable menu options until we've been authorised ==
        mnuExit.Enabled = False
        mnuAuthorise.Enabled = False
        mnuClearLog.Enabled = False

        _Twitter = New CTwitter
        _TwitterFeeds = New List(Of CTwitterPoll)

        '== Authorise the application ==
        tmrAuthorise.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs the authorisation call on the UI thread, so the window is unresponsive until it
    ''' returns. On success the form moves to the tray and polling starts. On failure polling stays
    ''' off until the user authorises again from the menu.
    ''' </summary>
    Private Function Authorise(Optional ByVal ReAuthorise As Boolean = False) As Boolean
        ___PSDebug.Append("Start tmrAuthorise_Tick", DebugMode.Normal, DebugIndent.Indent)

        _RequestingAuth = True
        ' Turned off first so the timer fires only once. Later attempts come only from the menus.
        Me.tmrAuthorise.Enabled = False

        '== Authorise the application ==
        Me.lblStatusPanel.Text = TEXT_AUTH
        ' Forces the status text to paint before the blocking authorisation call.
        sbStatus.Refresh()
        _Authorised = _Twitter.Authorise(ReAuthorise)

        If _Authorised Then
            Me.lblStatusPanel.Text = TEXT_NOFEEDS
            Me.WindowState = FormWindowState.Minimized
            ' WindowState changes alone do not raise Resize here, so the handler is called
            ' directly to hide the form and show the tray icon.
            frmMain_Resize(Me, New EventArgs)
            ShowBalloon()
            tmrPoll.Enabled = True

        Else
            Me.lblStatusPanel.Text = TEXT_AUTHFAIL
        End If

        '== Enable the menu options now we've been authorised ==
        mnuExit.Enabled = True
        ' These are re-enabled whether authorisation succeeded or failed, so the user can retry or
        ' exit.
        mnuAuthorise.Enabled = True
        mnuClearLog.Enabled = True

        ___PSDebug.Append("Finish tmrAuthorise_Tick", DebugMode.Normal, DebugIndent.Outdent)
        _RequestingAuth = False

        Return _Authorised
    End Function

    ''' <summary>
    ''' Minimising hides the form, and the tray icon is shown exactly when the form is hidden.
    ''' RestoreWindow relies on this to swap them back.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then Me.Visible = False

        notMain.Visible = Not Me.Visible 'Show or hide the notification icon

    End Sub

    Private Sub notMain_BalloonTipClicked(sender As Object, e As EventArgs) Handles notMain.BalloonTipClicked
        RestoreWindow()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        If MsgBox("Are you sure you wish to quit this application ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            ' The tray icon goes only once the user has said Yes, so after No it still restores the window
            notMain.Visible = False
            ' Disposing the icon removes it from the tray before the process ends.
            notMain.Dispose()
            Application.Exit()
        End If

    End Sub

    Private Sub mnuClearLog_Click(sender As Object, e As EventArgs) Handles mnuClearLog.Click
        lstLog.Items.Clear()

    End Sub

    ''' <summary>
    ''' Reads the WM_COPYDATA payload as cbData ANSI bytes and then picks fields out by key. A
    ''' missing field gives whatever GetStringSection2 returns. Val turns a non-numeric handle into
    ''' 0, and an unknown Action does nothing. Every message, handled or not, still goes to
    ''' MyBase.WndProc.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim cdata As COPYDATASTRUCT
        Dim action As String
        Dim lastID As String
        Dim screenName As String
        Dim notifyHWND As String
        Dim data As String

        Select Case m.Msg
            Case WM_COPYDATA
                ___PSDebug.Append("Start copy data messsage received", DebugMode.Normal, DebugIndent.Indent)

                ___PSDebug.Append("Getting lparam", DebugMode.Normal, DebugIndent.None)
                cdata = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)

                ___PSDebug.Append("Getting data", DebugMode.Normal, DebugIndent.None)
                ' The length comes from cbData, so the sender does not need to null-terminate the
                ' string.
                data = Marshal.PtrToStringAnsi(cdata.lpData, cdata.cbData)

                ___PSDebug.Append("Got data : " & data, DebugMode.Normal, DebugIndent.None)

                ' Each value is the text after "Key=" up to a space, so values cannot contain
                ' spaces.
                action = GetStringSection2(data, "Action", "=", False, " ", True)
                notifyHWND = GetStringSection2(data, "NotifyHWND", "=", False, " ", True)
                screenName = GetStringSection2(data, "ScreenName", "=", False, " ", True)
                lastID = GetStringSection2(data, "LastTweetID", "=", False, " ", True)

                Select Case action.ToUpper
                    Case "ADDFEED"
                        AddTwitterFeed(screenName, Val(notifyHWND), lastID)
                    Case "REMOVEFEED"
                        RemoveTwitterFeed(screenName, Val(notifyHWND))
                    Case "CLEARALL"
                        ' The handle is passed as the raw string here, not through Val as in the
                        ' other two actions.
                        ClearAll(notifyHWND)
                End Select

                ___PSDebug.Append("Finish copy data messsage received", DebugMode.Normal, DebugIndent.Outdent)

        End Select

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Removes every feed registered for one window. It walks backwards because each
    ''' RemoveTwitterFeed call deletes an entry, and this keeps the lower indices valid. Each
    ''' removal also rebuilds the list box and restarts the poll timer.
    ''' </summary>
    Private Sub ClearAll(ByVal HWND As String)
        Dim a As Long

        ___PSDebug.Append("Start ClearAll", DebugMode.Normal, DebugIndent.Indent)

        For a = _TwitterFeeds.Count - 1 To 0 Step -1
            If _TwitterFeeds.Item(a).NotifyHWND = HWND Then
                RemoveTwitterFeed(_TwitterFeeds.Item(a).ScreenName, _TwitterFeeds.Item(a).NotifyHWND)
            End If
        Next

        ___PSDebug.Append("Finish ClearAll", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Spreads the per-quarter-hour request allowance across the feeds. For example, 150 requests
    ''' over 30 feeds gives 5 polls per feed, so 900000/5 = 180000 ms. With 2 feeds, 900000/75 =
    ''' 12000 ms, which is raised to the 60000 ms floor.
    ''' </summary>
    Private Function GetTimerDelay(ByVal NumFeeds As Integer, ByVal MaxRequests As Integer) As Integer
        Dim delay As Double
        Dim freq As Double
        Const quarterHour = 900000 '== We want to make max requests within this period (15 minutes) in milliseconds ==
        Const minPollTime = 60000
        Const maxPollTime = 300000

        ___PSDebug.Append("Start GetTimerDelay, NumFeeds=" & NumFeeds & ",MaxRequests=" & MaxRequests, DebugMode.Normal, DebugIndent.Indent)

        ' A zero on either side avoids dividing by zero, and the interval falls back to 300000 ms.
        If NumFeeds = 0 Or MaxRequests = 0 Then
            delay = maxPollTime
        Else
            On Error Resume Next
            freq = MaxRequests / NumFeeds '== How many requests can we make per feed every 15 minutes ? ==
            delay = quarterHour / freq
            ' Only a floor is applied. For example, 300 feeds against 150 requests gives
            ' 900000/0.5 = 1800000 ms.
            delay = Math.Max(minPollTime, delay)
            If Err.Number <> 0 Then delay = maxPollTime
        End If

        ___PSDebug.Append("Finish GetTimerDelay with delay of " & delay, DebugMode.Normal, DebugIndent.Outdent)
        ' The Double is converted to Integer on return, rounding any fraction.
        Return delay
    End Function

    ''' <summary>
    ''' Matches the screen name without "@" and ignoring case, plus the same window handle, and
    ''' removes only the first match. If nothing matches, the list is unchanged but the display and
    ''' timer are still refreshed.
    ''' </summary>
    Private Sub RemoveTwitterFeed(ByVal strScreenName As String, ByVal NotifyHWND As Integer)
        ___PSDebug.Append("Start RemoveTwitterFeed - " & strScreenName, DebugMode.Normal, DebugIndent.Indent)

        strScreenName = strScreenName.Replace("@", "")
        If strScreenName.Trim.Length = 0 Then
            ___PSDebug.Append("Finish RemoveTwitterFeed - no screen name", DebugMode.Normal, DebugIndent.None)
            Exit Sub
        End If

        Dim a As Long

        For a = 0 To _TwitterFeeds.Count - 1
            If StrComp(strScreenName, _TwitterFeeds.Item(a).ScreenName, CompareMethod.Text) = 0 And _TwitterFeeds.Item(a).NotifyHWND = NotifyHWND Then
                _TwitterFeeds.RemoveAt(a)
                ' Leaving right after RemoveAt keeps the loop from reading past the shortened
                ' list.
                Exit For
            End If
        Next

        ListFeeds()

        ___PSDebug.Append("Getting timer delay", DebugMode.Normal, DebugIndent.None)
        ' CreateSubKey creates the registry key if it does not exist. A missing value defaults to
        ' 150 requests, and Val turns the stored value into a number.
        tmrPoll.Interval = GetTimerDelay(_TwitterFeeds.Count, Val(My.Computer.Registry.LocalMachine.CreateSubKey(TWITTER_ACCESS_REG).GetValue("MaxTwitterRequestsPerQuarterHour", 150)))
        ' Turning the timer off and on restarts its countdown with the new interval.
        tmrPoll.Enabled = False
        tmrPoll.Enabled = True

        ___PSDebug.Append("Finish RemoveTwitterFeed", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Adds a feed unless the same name (ignoring case and "@") is already registered for that
    ''' window. The poll timer is reset and a poll runs at once, even when the feed was a duplicate.
    ''' </summary>
    Private Sub AddTwitterFeed(ByVal strScreenName As String, ByVal NotifyHWND As Integer, ByVal LastTweetID As String)
        '== Clean the screen name ==
        Dim alreadyExists As Boolean = False
        Dim decLastTweetID As Decimal
        Dim a As Long

        ___PSDebug.Append("Start AddTwitterFeed - ScreenName:" & strScreenName & ",LastTweetID:" & LastTweetID, DebugMode.Normal, DebugIndent.Indent)

        strScreenName = strScreenName.Replace("@", "")
        If strScreenName.Trim.Length = 0 Then
            ___PSDebug.Append("Finish AddTwitterFeed - no screen name" & strScreenName, DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        '== Add a new Twitter feed to the list and starts its polling ==
        If _TwitterFeeds.Count > 0 Then
            For a = 0 To _TwitterFeeds.Count - 1
                If StrComp(strScreenName, _TwitterFeeds.Item(a).ScreenName, CompareMethod.Text) = 0 And _TwitterFeeds.Item(a).NotifyHWND = NotifyHWND Then
                    alreadyExists = True
                    Exit For
                End If
            Next
        End If

        If Not alreadyExists Then
            ___PSDebug.Append("Adding " & strScreenName & " to list", DebugMode.Normal, DebugIndent.None)
            ' A LastTweetID that does not parse becomes 0 and is passed to GetTweetsSinceID as the
            ' starting point.
            If Decimal.TryParse(LastTweetID, decLastTweetID) Then
                _TwitterFeeds.Add(New CTwitterPoll(strScreenName, NotifyHWND, decLastTweetID))
            Else
                _TwitterFeeds.Add(New CTwitterPoll(strScreenName, NotifyHWND, 0))
            End If

        Else
            ___PSDebug.Append(strScreenName & " is already in list", DebugMode.Normal, DebugIndent.None)

        End If

        ListFeeds()

        tmrPoll.Interval = GetTimerDelay(_TwitterFeeds.Count, Val(My.Computer.Registry.LocalMachine.CreateSubKey(TWITTER_ACCESS_REG).GetValue("MaxTwitterRequestsPerQuarterHour", 150)))
        tmrPoll.Enabled = False
        tmrPoll.Enabled = True
        ' Polls immediately instead of waiting a full interval. The tick itself still skips if a
        ' poll is already running or authorisation has not succeeded.
        tmrPoll_Tick(Me, New EventArgs)

        ___PSDebug.Append("Finish AddTwitterFeed - " & strScreenName, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Refills the user list in screen-name order. The status shows "Waiting..." when feeds exist
    ''' and "Ready" when none do.
    ''' </summary>
    Private Sub ListFeeds()
        Dim iFeeds As IOrderedEnumerable(Of CTwitterPoll)
        Dim a As Long

        ___PSDebug.Append("Start ListFeeds", DebugMode.Normal, DebugIndent.Indent)

        lstUsers.Items.Clear()


        ___PSDebug.Append("Sorting Feeds", DebugMode.Normal, DebugIndent.None)
        ' A query over the live list, so indexing it and calling Count below re-run the sort each
        ' time.
        iFeeds = From fd In _TwitterFeeds Order By fd.ScreenName

        ___PSDebug.Append("Listing Feeds", DebugMode.Normal, DebugIndent.None)
        For a = 0 To iFeeds.Count - 1
            lstUsers.Items.Add(iFeeds(a).ScreenName)
        Next

        lstUsers.Refresh()

        ' Any non-zero count is treated as True here.
        If iFeeds.Count Then
            Me.lblStatusPanel.Text = TEXT_IDLE
        Else
            Me.lblStatusPanel.Text = TEXT_NOFEEDS
        End If

        ___PSDebug.Append("Finish ListFeeds", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Goes through the timer handler, so this always calls Authorise(False), even when already
    ''' authorised.
    ''' </summary>
    Private Sub mnuAuthorise_Click(sender As Object, e As EventArgs) Handles mnuAuthorise.Click
        tmrAuthorise_Tick(Me, New EventArgs)

    End Sub

    ''' <summary>
    ''' Can be called from the poll thread. Invoke runs it synchronously on the UI thread, so the
    ''' poll waits until the line has been added. Errors are written only to the debug log.
    ''' </summary>
    Private Sub AddToRecentLog(ByVal str As String)

        Try
            If Me.InvokeRequired Then
                Dim d As New AddToRecentLogDelegate(AddressOf AddToRecentLog)
                Me.Invoke(d, New Object() {str})
            Else
                ___PSDebug.Append("Start AddToRecentLog : " & str, DebugMode.Normal, DebugIndent.Indent)

                ' Turns the {22} placeholder that PostTweetToWindow puts in for quotes back into a
                ' real quote for display.
                lstLog.Items.Add(str.Replace("{22}", ControlChars.Quote))
                ' Adding one line at a time keeps the log at no more than 1000 entries, dropping
                ' the oldest first.
                If lstLog.Items.Count > 1000 Then
                    lstLog.Items.RemoveAt(0)
                End If
                ' Selecting the last item scrolls the newest entry into view.
                lstLog.SelectedIndex = lstLog.Items.Count - 1
                lstLog.Refresh()

                ___PSDebug.Append("Finish AddToRecentLog : " & str, DebugMode.Normal, DebugIndent.Outdent)
            End If
        Catch ex As Exception
            ___PSDebug.Append("Finish AddToRecentLog : Error : " & ex.Message, DebugMode.Normal, DebugIndent.Outdent)
        End Try
    End Sub

    ''' <summary>
    ''' These delegates let the Invoke calls re-enter the same methods on the UI thread.
    ''' </summary>
    Private Delegate Sub SetStatusCaptionDelegate(ByVal [str] As String)
    Private Delegate Sub AddToRecentLogDelegate(ByVal [str] As String)

    ''' <summary>
    ''' Sets the status text from any thread. Errors from Invoke or the label are ignored.
    ''' </summary>
    Private Sub SetStatusCaption(ByVal str As String)
        Try
            If Me.InvokeRequired Then
                Dim d As New SetStatusCaptionDelegate(AddressOf SetStatusCaption)
                Me.Invoke(d, New Object() {str})
            Else
                Me.lblStatusPanel.Text = str
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread from the timer, from AddTwitterFeed, or from the "check now" menu. It
    ''' drops feeds whose window no longer answers and then hands the network work to a new thread.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        Dim tWorker As Thread
        Dim a As Long

        ___PSDebug.Append("Start tmrPoll_Tick", DebugMode.Normal, DebugIndent.Indent)

        ' _Busy is set only once the thread runs. A second tick that arrives before then can start
        ' another thread, which then waits on the SyncLock in PollTwitterThread.
        If _Busy Then
            ___PSDebug.Append("Finish tmrPoll_Tick - Busy", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        If _TwitterFeeds.Count = 0 Then
            ___PSDebug.Append("Finish tmrPoll_Tick - No Feeds", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        If Not _Authorised Then
            ___PSDebug.Append("Finish tmrPoll_Tick - Not Authorised", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        '== Remove any missing Windows from our tweeting list ==
        ___PSDebug.Append("Removing orphaned feeds", DebugMode.Normal, DebugIndent.None)
        ' Walks backwards because RemoveTwitterFeed deletes from the list being walked. A style
        ' lookup of 0 counts as the window being gone.
        For a = _TwitterFeeds.Count - 1 To 0 Step -1
            '== Is the worker window still there ==
            If GetWindowLong(_TwitterFeeds(a).NotifyHWND, enGetWindowLongFlags.GWL_STYLE) = 0 Then
                RemoveTwitterFeed(_TwitterFeeds(a).ScreenName, _TwitterFeeds(a).NotifyHWND)
            End If
        Next

        '== Start a new thread in the background and just fire the data ==
        tWorker = New Thread(AddressOf PollTwitterThread)
        ___PSDebug.Append("Starting poll thread", DebugMode.Normal, DebugIndent.None)
        ' A new thread is created on every tick that passes the checks.
        tWorker.Start()

        ___PSDebug.Append("Finish tmrPoll_Tick", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Runs on the thread that tmrPoll_Tick starts, one poll at a time. Each feed's LastTweetID
    ''' moves to each tweet sent, so the next poll starts after it.
    ''' </summary>
    Private Sub PollTwitterThread()
        ' The lock on _Twitter makes polls run one at a time.
        SyncLock _Twitter
            _Busy = True
            ___PSDebug.Append("Start PollTwitterThread", DebugMode.Normal, DebugIndent.Indent)
            SetStatusCaption(TEXT_CHECK)

            ' A copy, as the UI thread may change the list meanwhile
            For Each feed As CTwitterPoll In _TwitterFeeds.ToArray
                For Each tweet As CTwitter.QuareraTweet In _Twitter.GetTweetsSinceID(feed.ScreenName, feed.LastTweetID)
                    PostTweetToWindow(tweet, feed.NotifyHWND)
                    feed.LastTweetID = tweet.ID
                Next
            Next

            SetStatusCaption(TEXT_IDLE)
            ___PSDebug.Append("Finish PollTwitterThread", DebugMode.Normal, DebugIndent.Outdent)
            ' Cleared inside the lock. If a fetch throws, this line is never reached and later
            ' ticks stay skipped.
            _Busy = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the message as space-separated key="value" pairs and sends it to the window. Returns
    ''' True only when it was sent. If there is no tweet or the window is gone it returns the
    ''' default False, and PollTwitterThread ignores the result either way.
    ''' </summary>
    Private Function PostTweetToWindow(ByVal Tweet As CTwitter.QuareraTweet?, ByVal HWND As Integer) As Boolean
        Dim sb As Text.StringBuilder
        Dim tweetText As String

        ___PSDebug.Append("Start PostTweetToWindow", DebugMode.Normal, DebugIndent.Indent)

        If Not Tweet.HasValue Then
            ___PSDebug.Append("Finish PostTweetToWindow - no tweet", DebugMode.Normal, DebugIndent.Outdent)
            Exit Function
        End If

        ' Same check as in tmrPoll_Tick, because a window can close between the tick and this
        ' send.
        If GetWindowLong(HWND, enGetWindowLongFlags.GWL_STYLE) = 0 Then
            ___PSDebug.Append("Finish PostTweetToWindow - no Window", DebugMode.Normal, DebugIndent.Outdent)
            Exit Function
        End If

        '== Change this to suit whatever is required ==
        sb = New Text.StringBuilder("")
        With sb
            .Append("DataType=" & ControlChars.Quote & "Tweet" & ControlChars.Quote & " ")
            .Append("Reference=" & ControlChars.Quote & TWITTER_POLL_REF & ControlChars.Quote & " ")
            .Append("ScreenName=" & ControlChars.Quote & Tweet.Value.User & ControlChars.Quote & " ")
            .Append("TweetID=" & ControlChars.Quote & Tweet.Value.ID & ControlChars.Quote & " ")
            .Append("DatePosted=" & ControlChars.Quote & Tweet.Value.DateCreated & ControlChars.Quote & " ")

            ___PSDebug.Append("Checking for images in Tweet", DebugMode.Normal, DebugIndent.None)

            If My.Computer.FileSystem.FileExists(Tweet.Value.LocalImagePath) Then
                ' CInt(True) in VB is -1, so HasImage is "-1" when the local image file exists and
                ' "0" when it does not.
                .Append("HasImage=" & ControlChars.Quote & CInt(True) & ControlChars.Quote & " ")
                .Append("ImageFilename=" & ControlChars.Quote & Tweet.Value.LocalImagePath & ControlChars.Quote & " ")
            Else
                .Append("HasImage=" & ControlChars.Quote & CInt(False) & ControlChars.Quote & " ")
            End If

            ' Quotes in the text become {22} so they cannot end the quoted value early. An escaped
            ' &amp; is turned back into &.
            tweetText = (Tweet.Value.Text.Replace(ControlChars.Quote, "{22}")).Replace("&amp;", "&")
            .Append("TweetText=" & ControlChars.Quote & tweetText & ControlChars.Quote)
        End With

        ___PSDebug.Append("Sending data to Window", DebugMode.Normal, DebugIndent.None)
        ' The window, and the tweet's LastTweetID update, are handled even if logging fails
        ' afterwards.
        SendStringToWindow(HWND, sb.ToString)
        ' The log line uses the encoded text, and AddToRecentLog turns {22} back into quotes.
        AddToRecentLog(Tweet.Value.DateCreated & " : " & Tweet.Value.User & " : " & tweetText)

        ___PSDebug.Append("Finish PostTweetToWindow", DebugMode.Normal, DebugIndent.Outdent)
        Return True
    End Function

    Private Sub tmrAuthorise_Tick(sender As Object, e As EventArgs) Handles tmrAuthorise.Tick
        Call Authorise(False)

    End Sub

    ''' <summary>
    ''' Shows the tray hint only while the ShowBalloonTip value is non-zero or missing, and then
    ''' stores 0 so it is not shown again.
    ''' </summary>
    Private Sub ShowBalloon()
        Dim balloon As Integer
        Dim tw As Microsoft.Win32.RegistryKey

        '== Have we shown the balloon tip before ?
        '== If not, enable it, otherwise, remains disabled ==
        tw = My.Computer.Registry.LocalMachine.OpenSubKey(TWITTER_ACCESS_REG, True)

        balloon = 1
        If tw IsNot Nothing Then
            ' Val turns the stored value into a number, and any non-zero result counts as True
            ' below.
            balloon = Val(tw.GetValue("ShowBalloonTip", 1))
        End If

        If balloon Then
            notMain.BalloonTipTitle = "P Squared Twitter Capture"
            notMain.BalloonTipText = "The application will continue to run while in the System Tray.  Click the application icon to restore it."
            notMain.BalloonTipIcon = ToolTipIcon.Info
            ' The 10000 ms timeout is passed to ShowBalloonTip.
            notMain.ShowBalloonTip(10000)
        End If

        '== Update the registry to make sure we don't show this again ==
        If tw IsNot Nothing Then
            ' The key was opened writable above, so the flag can be saved through it before it is
            ' closed.
            If balloon Then tw.SetValue("ShowBalloonTip", 0)
            tw.Close()

        Else
            ' When the key did not exist, Registry.SetValue creates it along with the value.
            If balloon Then My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & TWITTER_ACCESS_REG, "ShowBalloonTip", 0)

        End If

    End Sub

    Private Sub mnuResetCredentials_Click(sender As Object, e As EventArgs) Handles mnuResetCredentials.Click
        If MsgBox("Reset credentials ?" & vbLf & vbLf & "Receiving further Tweets will require re-authentication.", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            '== Clear the credentials from the registry ==
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\" & TWITTER_ACCESS_REG, "AccessToken", "")
            ' Both stored tokens are blanked before Authorise(True) runs, which requests a fresh
            ' authorisation.
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\" & TWITTER_ACCESS_REG, "OAuthToken", "")

            Call Authorise(True)
        End If
    End Sub

    Private Sub lstLog_MouseDown(sender As Object, e As MouseEventArgs) Handles lstLog.MouseDown
        ' Copy is enabled only when the log has lines.
        If e.Button = MouseButtons.Right Then
            mnuCopy.Enabled = lstLog.Items.Count <> 0
            cmsCopy.Show(lstLog, e.Location)
        End If
    End Sub

    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        ' Copies nothing when no line is selected.
        If lstLog.SelectedItem IsNot Nothing Then Clipboard.SetText(lstLog.SelectedItem.ToString)
    End Sub

    Private Sub mnuCheckTweetsNow_Click(sender As Object, e As EventArgs) Handles mnuCheckTweetsNow.Click
        ' Same path as a timer tick, so the busy, no-feed and authorisation checks still apply.
        tmrPoll_Tick(Me, EventArgs.Empty)
    End Sub

    Private Sub notMain_MouseUp(sender As Object, e As MouseEventArgs) Handles notMain.MouseUp
        If e.Button = MouseButtons.Left Then
            RestoreWindow()
        ElseIf e.Button = MouseButtons.Right Then
            ' Keeps the tray icon showing on a right click.
            notMain.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Makes the form visible before leaving the minimised state, then lets the Resize logic hide
    ''' the tray icon.
    ''' </summary>
    Private Sub RestoreWindow()
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        frmMain_Resize(Me, EventArgs.Empty)
    End Sub
End Class
