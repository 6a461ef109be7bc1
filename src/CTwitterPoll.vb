''' <summary>
''' One polled feed: the account, the window its tweets go to, and the last tweet sent there.
''' </summary>
Public Class CTwitterPoll
    Public ScreenName As String
    Public NotifyHWND As Integer
    Public LastTweetID As Decimal

    Public Sub New(ByVal ScreenName As String, ByVal NotifyHWND As Integer, ByVal LastTweetID As Decimal)
        Me.ScreenName = ScreenName
        Me.NotifyHWND = NotifyHWND
        Me.LastTweetID = LastTweetID
    End Sub
End Class
