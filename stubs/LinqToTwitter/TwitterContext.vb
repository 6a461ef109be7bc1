' Stand-in for LinqToTwitter's TwitterContext and for Twitter's service. The service is a store
' folder (LINQTOTWITTER_STORE, else LinqToTwitter in the user's local application data) holding
' statuses.txt and directmessages.txt, one item a line, tab-separated: ID, screen name (the
' sender, for a message), CreatedAt in UTC as yyyy-MM-ddTHH:mm:ssZ, text, and for a status an
' optional media URL of a photo.

Public Class TwitterContext
    Private ReadOnly _Authorizer As PinAuthorizer

    Public Sub New(ByVal Authorizer As PinAuthorizer)
        _Authorizer = Authorizer
    End Sub

    Friend Sub CheckAuthorized()
        ' The stub throws "Not signed in" itself, before any request is made. With LinqToTwitter,
        ' an unsigned request is refused by Twitter's service as an HTTP 401 error, which reaches
        ' the caller as the library's exception and not with this message.
        If Not _Authorizer.IsAuthorized Then Throw New Exception("Not signed in")
    End Sub

    Public ReadOnly Property Status As IQueryable(Of LinqToTwitter.Status)
        Get
            Return New TwitterQuery(Of LinqToTwitter.Status)(New TwitterQueryProvider(
                Function(request) From f In Answer(TwitterStore.STATUSES, "ScreenName", request)
                                  Select New LinqToTwitter.Status With {.StatusID = f(0), .ScreenName = f(1), .CreatedAt = TwitterStore.ParseDate(f(2)), .Text = f(3),
                                      .Entities = New Entities With {.MediaEntities = (From url In f.Skip(4) Where url <> "" Select New MediaEntity With {.Type = "photo", .MediaUrl = url}).ToList}}))
        End Get
    End Property

    Public ReadOnly Property DirectMessage As IQueryable(Of LinqToTwitter.DirectMessage)
        Get
            Return New TwitterQuery(Of LinqToTwitter.DirectMessage)(New TwitterQueryProvider(
                Function(request) From f In Answer(TwitterStore.DIRECTMESSAGES, "SenderScreenName", request)
                                  Select New LinqToTwitter.DirectMessage With {.ID = f(0), .SenderScreenName = f(1), .CreatedAt = TwitterStore.ParseDate(f(2)), .Text = f(3)}))
        End Get
    End Property

    ''' <summary>
    ''' The store's answer to a request: that account's items, newest first, only IDs above
    ''' SinceID, at most Count.
    ''' </summary>
    Private Function Answer(ByVal FileName As String, ByVal AccountMember As String, ByVal Request As Dictionary(Of String, Object)) As IEnumerable(Of String())
        CheckAuthorized()
        Dim account As Object = Nothing, sinceID As Object = Nothing, count As Object = Nothing
        Request.TryGetValue(AccountMember, account)
        If Not Request.TryGetValue("SinceID", sinceID) Then sinceID = 0D
        ' With no Count in the request, the stub answers with every matching item. Twitter's
        ' service returns only a page of limited size instead.
        If Not Request.TryGetValue("Count", count) Then count = Integer.MaxValue
        Return (From f In TwitterStore.Read(FileName)
                Where (account Is Nothing OrElse String.Equals(f(1), account, StringComparison.OrdinalIgnoreCase)) AndAlso CDec(f(0)) > CDec(sinceID)
                Order By CDec(f(0)) Descending).Take(CInt(count)).ToList
    End Function
End Class

Friend Class TwitterStore
    Friend Const STATUSES As String = "statuses.txt"
    Friend Const DIRECTMESSAGES As String = "directmessages.txt"
    Private Const DATE_FORMAT As String = "yyyy-MM-ddTHH:mm:ssZ"
    Private Shared ReadOnly _Lock As New Object

    Friend Shared ReadOnly Property Folder As String
        Get
            Dim path As String = Environment.GetEnvironmentVariable("LINQTOTWITTER_STORE")
            If String.IsNullOrEmpty(path) Then path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LinqToTwitter")
            IO.Directory.CreateDirectory(path)
            Return path
        End Get
    End Property

    Friend Shared Function Read(ByVal FileName As String) As List(Of String())
        Dim file As String = IO.Path.Combine(Folder, FileName)
        If Not IO.File.Exists(file) Then Return New List(Of String())
        Return (From line In IO.File.ReadAllLines(file) Where line.Trim <> "" Select line.Split(ControlChars.Tab)).ToList
    End Function

    Friend Shared Function ParseDate(ByVal Text As String) As DateTime
        Return DateTime.ParseExact(Text, DATE_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
    End Function

    ''' <summary>
    ''' IDs come from one increasing sequence across both files.
    ''' </summary>
    Friend Shared Function NextID() As Decimal
        ' The IDs are small and consecutive here: the largest in both files plus 1, or 1 for an
        ' empty store. Twitter's own IDs are large 64-bit numbers that are not consecutive.
        Return (From f In Read(STATUSES).Concat(Read(DIRECTMESSAGES)) Select CDec(f(0))).DefaultIfEmpty(0D).Max + 1
    End Function

    Friend Shared Sub Add(ByVal FileName As String, ByVal ID As String, ByVal ScreenName As String, ByVal CreatedAt As DateTime, ByVal Text As String)
        SyncLock _Lock
            IO.File.AppendAllText(IO.Path.Combine(Folder, FileName), String.Join(ControlChars.Tab, ID, ScreenName, CreatedAt.ToString(DATE_FORMAT, CultureInfo.InvariantCulture),
                                  Text.Replace(ControlChars.Tab, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ")) & ControlChars.Lf)
        End SyncLock
    End Sub
End Class

''' <summary>
''' A query on the service. Enumerating it sends the request to the store and runs the rest of
''' the query over the answer as LINQ to Objects.
''' </summary>
Public Class TwitterQuery(Of T)
    Implements IOrderedQueryable(Of T)

    Private ReadOnly _Provider As TwitterQueryProvider
    Private ReadOnly _Expression As Expression

    Friend Sub New(ByVal Provider As TwitterQueryProvider, Optional ByVal Expression As Expression = Nothing)
        _Provider = Provider
        _Expression = If(Expression, Expressions.Expression.Constant(Me))
    End Sub

    Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
        Get
            Return GetType(T)
        End Get
    End Property

    Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
        Get
            Return _Expression
        End Get
    End Property

    Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
        Get
            Return _Provider
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return _Provider.Execute(Of IEnumerable(Of T))(_Expression).GetEnumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Friend Class TwitterQueryProvider
    Inherits ExpressionVisitor
    Implements IQueryProvider

    Private Shared ReadOnly RequestMembers() As String = {"Type", "Count", "ScreenName", "SenderScreenName", "SinceID", "IncludeEntities", "IncludeRetweets"}
    Private ReadOnly _Answer As Func(Of Dictionary(Of String, Object), IEnumerable)
    Private _Request As Dictionary(Of String, Object)
    Private _Source As IQueryable

    Friend Sub New(ByVal Answer As Func(Of Dictionary(Of String, Object), IEnumerable))
        _Answer = Answer
    End Sub

    Public Function CreateQuery(Of TElement)(ByVal Expression As Expression) As IQueryable(Of TElement) Implements IQueryProvider.CreateQuery
        Return New TwitterQuery(Of TElement)(Me, Expression)
    End Function

    Public Function CreateQuery(ByVal Expression As Expression) As IQueryable Implements IQueryProvider.CreateQuery
        Return CType(Activator.CreateInstance(GetType(TwitterQuery(Of )).MakeGenericType(Expression.Type.GetGenericArguments()(0)),
                                              Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Object() {Me, Expression}, Nothing), IQueryable)
    End Function

    ''' <summary>
    ''' The conditions on request members become the request, and True in the query; the query's
    ''' source becomes the store's answer.
    ''' </summary>
    Public Function Execute(Of TResult)(ByVal Expression As Expression) As TResult Implements IQueryProvider.Execute
        SyncLock Me
            _Request = New Dictionary(Of String, Object)
            _Source = Nothing
            Dim query As Expression = Visit(Expression)
            _Source = Queryable.AsQueryable(_Answer(_Request))
            query = Visit(query)
            Return Expressions.Expression.Lambda(Of Func(Of TResult))(query).Compile()()
        End SyncLock
    End Function

    Public Function Execute(ByVal Expression As Expression) As Object Implements IQueryProvider.Execute
        Return Execute(Of Object)(Expression)
    End Function

    Private Shared Function RequestMember(ByVal Node As Expression) As MemberExpression
        Do While TypeOf Node Is UnaryExpression
            Node = CType(Node, UnaryExpression).Operand
        Loop
        Dim member As MemberExpression = TryCast(Node, MemberExpression)
        If member IsNot Nothing AndAlso TypeOf member.Expression Is ParameterExpression AndAlso RequestMembers.Contains(member.Member.Name) Then Return member
        Return Nothing
    End Function

    Protected Overrides Function VisitBinary(ByVal Node As BinaryExpression) As Expression
        Dim left As Expression = Node.Left, right As Expression = Node.Right
        ' Visual Basic compiles a string "=" into CompareString(left, right, ...) = 0
        Dim compare As MethodCallExpression = TryCast(left, MethodCallExpression)
        If compare IsNot Nothing AndAlso compare.Method.Name = "CompareString" Then
            left = compare.Arguments(0)
            right = compare.Arguments(1)
        End If

        Dim member As MemberExpression = RequestMember(left), value As Expression = right
        If member Is Nothing Then
            member = RequestMember(right)
            value = left
        End If
        If member Is Nothing Then Return MyBase.VisitBinary(Node)

        _Request(member.Member.Name) = Expressions.Expression.Lambda(value).Compile().DynamicInvoke()
        Return Expressions.Expression.Constant(True)
    End Function

    Protected Overrides Function VisitConstant(ByVal Node As ConstantExpression) As Expression
        If _Source IsNot Nothing AndAlso TypeOf Node.Value Is IQueryable Then Return Expressions.Expression.Constant(_Source)
        Return Node
    End Function
End Class
