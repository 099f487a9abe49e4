' Stand-in for the LinqToTwitter library and the Twitter service behind it, which can't be had
' here. It has only the members that CTwitter calls. The service's posts are kept in one XML file
' (TWITTER_STORE, else twitter-store.xml in the temp folder); sign-in has one account, named
' after the machine's user.
Imports System.IO
Imports System.Linq.Expressions
Imports System.Xml.Serialization

Namespace LinqToTwitter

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
    ''' Authorize in this stub never reaches Twitter: the token in the page link is a random GUID,
    ''' any non-empty PIN is accepted, and the OAuth and access tokens it stores are fresh random
    ''' GUIDs, unlike LinqToTwitter, which exchanges the PIN with the service for real tokens.
    ''' </summary>
    Public Sub Authorize()
      If String.IsNullOrEmpty(Credentials.ConsumerKey) OrElse String.IsNullOrEmpty(Credentials.ConsumerSecret) Then
        Throw New UnauthorizedAccessException("401 Unauthorized: the consumer key and secret are required")
      End If
      GoToTwitterAuthorization.Invoke(OAuthAuthorizeUrl & "?oauth_token=" & Guid.NewGuid().ToString("N"))
      If String.IsNullOrEmpty(GetPin.Invoke()) Then
        Throw New UnauthorizedAccessException("401 Unauthorized: no PIN was given")
      End If
      Credentials.OAuthToken = Guid.NewGuid().ToString("N")
      Credentials.AccessToken = Guid.NewGuid().ToString("N")
    End Sub
  End Class

  Public Enum StatusType
    User
  End Enum

  Public Class MediaEntity
    Public Property Type As String
    Public Property MediaUrl As String
  End Class

  Public Class Entities
    Public Property MediaEntities As New List(Of MediaEntity)
  End Class

  Public Class Status
    Public Property StatusID As String
    Public Property ScreenName As String
    Public Property Text As String
    Public Property CreatedAt As DateTime
    Public Property Entities As New Entities
    ' The query parameters: the service sets them on each post that a query returns.
    Public Property Type As StatusType
    Public Property Count As Integer
    Public Property IncludeEntities As Boolean
    Public Property IncludeRetweets As Boolean
  End Class

  Public Class TwitterContext

    Private ReadOnly mAuthorizer As PinAuthorizer

    Public Sub New(ByVal authorizer As PinAuthorizer)
      mAuthorizer = authorizer
    End Sub

    ''' <summary>The signed-in user's timeline, or another's by ScreenName in the Where clause.</summary>
    Public ReadOnly Property Status As TwitterQueryable(Of Status)
      Get
        Return New TwitterQueryable(Of Status)(Nothing)
      End Get
    End Property

    ''' <summary>
    ''' UpdateStatus in this stub posts nothing; it appends the post to the local XML store under
    ''' the next ID above the highest stored one, where Twitter assigns the ID itself.
    ''' </summary>
    Public Function UpdateStatus(ByVal text As String) As Status
      If mAuthorizer Is Nothing OrElse Not mAuthorizer.IsAuthorized Then
        Throw New UnauthorizedAccessException("401 Unauthorized: not signed in")
      End If
      If String.IsNullOrEmpty(text) Then
        Throw New ArgumentException("403 Forbidden: missing status text")
      End If
      Dim posts As List(Of Status) = Load()
      Dim post As New Status With {
        .StatusID = (posts.Select(Function(p) CDec(p.StatusID)).DefaultIfEmpty(0).Max() + 1).ToString(),
        .ScreenName = Environment.UserName, .Text = text, .CreatedAt = DateTime.Now}
      posts.Add(post)
      Using stream As New FileStream(StorePath, FileMode.Create)
        Serializer.Serialize(stream, posts)
      End Using
      Return post
    End Function

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(List(Of Status)))

    Private Shared ReadOnly Property StorePath As String
      Get
        Return If(Environment.GetEnvironmentVariable("TWITTER_STORE"), Path.Combine(Path.GetTempPath(), "twitter-store.xml"))
      End Get
    End Property

    Friend Shared Function Load() As List(Of Status)
      If Not File.Exists(StorePath) Then Return New List(Of Status)
      Using stream As New FileStream(StorePath, FileMode.Open)
        Return CType(Serializer.Deserialize(stream), List(Of Status))
      End Using
    End Function

  End Class

  ''' <summary>
  ''' A query of the service, and its own provider. When enumerated, it asks the store for the
  ''' posts that the Where clause's parameters pick, as the service would, then runs the whole
  ''' query over them in memory.
  ''' </summary>
  Public Class TwitterQueryable(Of T)
    Implements IOrderedQueryable(Of T), IQueryProvider

    Private ReadOnly mExpression As Expression

    Public Sub New(ByVal expression As Expression)
      mExpression = If(expression, Expression.Constant(Me))
    End Sub

    Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
      Get
        Return GetType(T)
      End Get
    End Property

    Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
      Get
        Return mExpression
      End Get
    End Property

    Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
      Get
        Return Me
      End Get
    End Property

    Public Function CreateQuery(Of TElement)(ByVal expression As Expression) As IQueryable(Of TElement) Implements IQueryProvider.CreateQuery
      Return New TwitterQueryable(Of TElement)(expression)
    End Function

    Public Function CreateQuery(ByVal expression As Expression) As IQueryable Implements IQueryProvider.CreateQuery
      Throw New NotSupportedException()
    End Function

    Public Function Execute(Of TResult)(ByVal expression As Expression) As TResult Implements IQueryProvider.Execute
      Throw New NotSupportedException()
    End Function

    Public Function Execute(ByVal expression As Expression) As Object Implements IQueryProvider.Execute
      Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Unlike the service, this stub answers a timeline query without checking sign-in, picks posts
    ''' by ScreenName alone and ignores Type, IncludeEntities and IncludeRetweets.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      Dim query As New TimelineQuery
      query.Visit(mExpression)
      Dim count As Integer = If(query.Parameters.ContainsKey("Count"), CInt(query.Parameters("Count")), 20)
      Dim posts As List(Of Status) = TwitterContext.Load().
        Where(Function(p) p.ScreenName = CStr(query.Parameters("ScreenName"))).
        OrderByDescending(Function(p) CDec(p.StatusID)).Take(count).ToList()
      For Each post In posts
        For Each parameter In query.Parameters
          GetType(Status).GetProperty(parameter.Key).SetValue(post, parameter.Value)
        Next
      Next
      query.Posts = posts.AsQueryable()
      Return query.Posts.Provider.CreateQuery(Of T)(query.Visit(mExpression)).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

  End Class

  ''' <summary>
  ''' Reads the `tw.X = value` parameters of a query; once Posts is set, puts them in place of the
  ''' service as the query's source.
  ''' </summary>
  Friend Class TimelineQuery
    Inherits ExpressionVisitor

    Public ReadOnly Parameters As New Dictionary(Of String, Object)
    Public Posts As IQueryable(Of Status)

    Protected Overrides Function VisitConstant(ByVal node As ConstantExpression) As Expression
      If Posts IsNot Nothing AndAlso TypeOf node.Value Is IQueryable Then Return Expression.Constant(Posts)
      Return node
    End Function

    Protected Overrides Function VisitBinary(ByVal node As BinaryExpression) As Expression
      If node.NodeType = ExpressionType.Equal Then
        Dim left As Expression = node.Left
        Dim right As Expression = node.Right
        Dim compare = TryCast(left, MethodCallExpression)
        If compare IsNot Nothing AndAlso compare.Method.Name = "CompareString" Then
          left = compare.Arguments(0)
          right = compare.Arguments(1)
        End If
        If left.NodeType = ExpressionType.Convert Then left = CType(left, UnaryExpression).Operand
        Dim member = TryCast(left, MemberExpression)
        If member IsNot Nothing AndAlso TypeOf member.Expression Is ParameterExpression Then
          Parameters(member.Member.Name) = Expression.Lambda(Expression.Convert(right, member.Type)).Compile().DynamicInvoke()
        End If
      End If
      Return MyBase.VisitBinary(node)
    End Function

  End Class

End Namespace
