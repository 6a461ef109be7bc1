' Stand-in for the LinqToTwitter types that CTwitter reads and queries on. Type, Count,
' ScreenName, SenderScreenName, SinceID, IncludeEntities and IncludeRetweets are request members:
' a query's conditions on them go to the store (TwitterContext).

Public Enum StatusType
    User
End Enum

Public Enum DirectMessageType
    SentTo
End Enum

Public Class MediaEntity
    Public Property Type As String
    Public Property MediaUrl As String
End Class

Public Class Entities
    Public Property MediaEntities As New List(Of MediaEntity)
End Class

Public Class Status
    Public Property Type As StatusType
    Public Property Count As Integer
    Public Property ScreenName As String
    Public Property IncludeEntities As Boolean
    Public Property IncludeRetweets As Boolean
    Public Property StatusID As String
    Public Property CreatedAt As DateTime
    Public Property Text As String
    Public Property Entities As New Entities
End Class

Public Class DirectMessage
    Public Property Type As DirectMessageType
    Public Property Count As Integer
    Public Property IncludeEntities As Boolean
    Public Property SenderScreenName As String
    Public Property SinceID As ULong
    Public Property ID As String
    Public Property CreatedAt As DateTime
    Public Property Text As String
End Class

Public Module StatusExtensions
    ''' <summary>
    ''' Posts a status of the signed-in account (LINQTOTWITTER_SCREENNAME, else the login name).
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function UpdateStatus(ByVal Context As TwitterContext, ByVal Text As String, ByVal IncludeEntities As Boolean) As Status
        Context.CheckAuthorized()
        Dim status As New Status With {.StatusID = TwitterStore.NextID.ToString, .CreatedAt = DateTime.UtcNow, .Text = Text,
                                       .ScreenName = If(Environment.GetEnvironmentVariable("LINQTOTWITTER_SCREENNAME"), Environment.UserName)}
        TwitterStore.Add(TwitterStore.STATUSES, status.StatusID, status.ScreenName, status.CreatedAt, status.Text)
        Return status
    End Function
End Module
