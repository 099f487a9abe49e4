Imports LinqToTwitter

Public Class CTwitter

  Private Const C_TWITTER_BASEURL As String = "https://api.twitter.com/1/"

  Private Const C_TWITTER_SEARCHURL As String = "https://search.twitter.com/"

  Private mstrConsumerKey As String = ""
  Private mstrConsumerSecret As String = ""
  Private mstrAuthRegKey As String = ""
  Private mstrAccessToken As String = ""
  Private mstrOAuthToken As String = ""
  Private msLastError As New System.Text.StringBuilder("")
  Private mbGetImages As Boolean = False

  Private mTwitterAuthoriser As PinAuthorizer
  Private mTwitterContext As TwitterContext

  Private mfrmBrowser As frmBrowser
  Private mbSilentMode As Boolean = False

  Public Class PsqTweet
    Protected Friend ID As String
    Protected Friend User As String
    Protected Friend DateCreated As DateTime
    Protected Friend Text As String
    Protected Friend LocalImagePath As String
    ''' <summary>
    ''' Status defaults to Failed and changes only when a post is actually read.
    ''' </summary>
    Protected Friend Status As enTweetStatus = enTweetStatus.Failed
  End Class

#Region "User functions"

  Public Function PostTweet(ByRef strTweet As String) As Boolean

    '********************************************************************************
    'Purpose:   Update the user's status on their twitter account
    'Returns:   True if update OK.  False otherwise
    '********************************************************************************

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.PostTweet: " & strTweet
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    Try

      ' A new context is built on every call so that it always uses the current authoriser,
      ' including one rebuilt by Authorise(True).
      mTwitterContext = New TwitterContext(mTwitterAuthoriser)
      mTwitterContext.UpdateStatus(strTweet)

      ' --- Trace --- 
      strTrace = "Tweet posted"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 


      PostTweet = True

    Catch ex As Exception

      ' LastError holds only the most recent failure message.
      msLastError.Clear()
      msLastError.Append(ex.Message)
      ___PSDebug.AppendException(DebugMode.Normal, ex)
      PostTweet = False

    End Try

    ' --- Trace --- 
    strTrace = "Finish CTwitter.PostTweet"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

  End Function

  Public Function GetLatestTweet(ByVal UserName As String) As PsqTweet

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.GetLatestTweet for " & UserName
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    Dim PsqTweet As PsqTweet = Nothing

    Try

      mTwitterContext = New TwitterContext(mTwitterAuthoriser)

      Dim Twts = From tw In mTwitterContext.Status _
                     Where tw.Type = StatusType.User _
                         And tw.Count = 1 _
                         And tw.ScreenName = UserName _
                         And tw.IncludeEntities = True _
                         And tw.IncludeRetweets = True _
                     Select tw

      ' The result is created before the query runs, because the query runs only when it is
      ' enumerated. If no post comes back or enumeration throws, the caller gets an object whose
      ' Status is still Failed. The result is Nothing only when the context itself cannot be
      ' built.
      PsqTweet = New PsqTweet

      ' Count = 1 asks for a single post. If more come back, the last one enumerated wins.
      For Each tweet In Twts

        PsqTweet.DateCreated = tweet.CreatedAt
        PsqTweet.Text = tweet.Text
        PsqTweet.User = tweet.ScreenName
        PsqTweet.Status = enTweetStatus.OK

        ' --- Trace --- 
        strTrace = "Got Tweet : " & PsqTweet.Text
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
        ' --- End of Trace --- 

      Next


    Catch ex As Exception

      ' --- Trace --- 
      msLastError.Clear()
      msLastError.Append(ex.Message)
      strTrace = "Error getting Tweet : " & ex.Message
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

    End Try

    ' --- Trace --- 
    strTrace = "Finish CTwitter.GetLatestTweet"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

    Return PsqTweet

  End Function

  Public Function GetTweetsSinceID(ByVal UserName As String, ByVal TweetID As String) As List(Of PsqTweet)

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.GetTweetsSinceID for " & UserName
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    Dim ldecTweetID As Decimal
    ' The list is never Nothing. If an error occurs part way through, the caller gets the posts
    ' already added.
    Dim ltTweets As New List(Of PsqTweet)

    Try

      strTrace = "Creating context"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)

      mTwitterContext = New TwitterContext(mTwitterAuthoriser)

      ' A missing or non-numeric ID becomes 0, which makes every post the query returns count as
      ' newer.
      If Not Decimal.TryParse(TweetID, ldecTweetID) Then
        ldecTweetID = 0
      End If

      ' --- Trace --- 
      strTrace = "Retrieving Tweets"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

      Dim Twts As TwitterQueryable(Of Status) = From tw In mTwitterContext.Status _
                   Where tw.Type = StatusType.User _
                      And tw.IncludeRetweets = True _
                      And tw.IncludeEntities = True _
                      And tw.ScreenName = UserName _
                       And CDec(tw.StatusID) > ldecTweetID _
                 Order By tw.CreatedAt Ascending _
                      Select tw

      Dim Tweet As PsqTweet
      Dim Media As List(Of MediaEntity)

      ' --- Trace --- 
      strTrace = "Enumerating Tweets"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

      For Each tw In Twts

        Tweet = New PsqTweet

        Tweet.DateCreated = tw.CreatedAt
        Tweet.Text = tw.Text
        Tweet.User = tw.ScreenName
        Tweet.ID = tw.StatusID
        Tweet.Status = enTweetStatus.OK


        ' --- Trace --- 
        strTrace = "Got Tweet : " & Tweet.Text
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
        ' --- End of Trace --- 

        ' --- Trace --- 
        strTrace = "Enumerating Media URLs"
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
        ' --- End of Trace --- 

        Media = tw.Entities.MediaEntities

        Dim md As MediaEntity

        ' Only the first photo of each post is downloaded. Other media types are ignored.
        For Each md In Media

          If md.Type.ToUpper = "PHOTO" Then

            ' GetImage returns "" on an unsupported extension or a failed download, so
            ' LocalImagePath can be "".
            Tweet.LocalImagePath = GetImage(md.MediaUrl)

            ' --- Trace --- 
            strTrace = "Found image : " & Tweet.LocalImagePath
            ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
            ' --- End of Trace --- 

            Exit For

          End If

        Next

        ltTweets.Add(Tweet)

      Next


    Catch ex As Exception

      ' --- Trace --- 
      msLastError.Clear()
      msLastError.Append(ex.Message)
      strTrace = "Error getting Tweets : " & ex.Message
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 


    End Try

    ' --- Trace --- 
    strTrace = "Finish CTwitter.GetTweetsSinceID"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

    Return ltTweets

  End Function

  Private Sub WriteRegAccessTokens()

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.WriteRegAccessTokens"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    My.Computer.Registry.SetValue(mstrAuthRegKey, "AccessToken", mstrAccessToken)
    My.Computer.Registry.SetValue(mstrAuthRegKey, "OAuthToken", mstrOAuthToken)

    ' --- Trace --- 
    strTrace = "Finish CTwitter.WriteRegAccessTokens"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

  End Sub

  Private Sub ReadRegAccessTokens()

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.ReadRegAccessTokens"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    mstrAccessToken = My.Computer.Registry.GetValue(mstrAuthRegKey, "AccessToken", "")
    mstrOAuthToken = My.Computer.Registry.GetValue(mstrAuthRegKey, "OAuthToken", "")

    ' --- Trace --- 
    strTrace = "Finish CTwitter.ReadRegAccessTokens"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

  End Sub

  Public Function GetImage(ByRef MediaURL As String) As String

    ' This returns before the trace indent, so no matching outdent is needed.
    If String.IsNullOrEmpty(MediaURL) Then Return ""

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.GetImage (" & MediaURL & ")"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 


    Dim fileName As String
    Dim directoryName As String
    Dim webClient As System.Net.WebClient
    Dim OK As Boolean = False
    Dim ltFormats As New List(Of String)
    Dim intCount As Integer
    Dim newFileName As String
    Dim tempFileName As String


    ' We need to determine file name in URL
    ltFormats.Add(".gif")
    ltFormats.Add(".bmp")
    ltFormats.Add(".jpg")
    ltFormats.Add(".jpeg")
    ltFormats.Add(".png")

    For intCount = 0 To ltFormats.Count - 1

      ' The match is case-insensitive and must be at the very end of the URL. A URL ending in a
      ' query string or fragment is rejected and the method returns "".
      If MediaURL.ToLower.EndsWith(ltFormats(intCount)) Then
        OK = True
        Exit For
      End If

    Next

    If Not OK Then

      ' --- Trace --- 
      strTrace = "Finish CTwitter.GetImage (Unsupported file extension)"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
      ' --- End of Trace --- 

      Return ""
    End If

    webClient = New System.Net.WebClient

    ' GetTempFileName creates an empty file, which DownloadFile then overwrites.
    tempFileName = My.Computer.FileSystem.GetTempFileName
    'NB tempFilename ends in TMP

    Try

      ' --- Trace --- 
      strTrace = "Downloading to " & tempFileName
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

      webClient.DownloadFile(MediaURL, tempFileName)

      ' --- Trace --- 
      strTrace = "Downloaded OK"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 


      'the lefit task here is to get the directory and ensure the filename has the correct extension
      newFileName = My.Computer.FileSystem.GetFileInfo(tempFileName).Name

      'Now remove current extension
      newFileName = Left(newFileName, newFileName.Length - 4)

      'Add the extension needed for the weblog
      newFileName = newFileName & MediaURL.Substring(MediaURL.LastIndexOf("."c))

      'Now call the rename method
      My.Computer.FileSystem.RenameFile(tempFileName, newFileName)

      ' This reads the directory from the old temp path string. The rename has not moved the file,
      ' so the directory is still correct.
      directoryName = My.Computer.FileSystem.GetFileInfo(tempFileName).DirectoryName

      'Ensure the directory name ends with a slash
      If Not directoryName.EndsWith("\") Then
        directoryName &= "\"
      End If

      'And tack on the new file name
      fileName = directoryName & newFileName

    Catch ex As Exception

      ' --- Trace --- 
      msLastError.Clear()
      msLastError.Append(ex.Message)
      strTrace = "Error downloading file : " & ex.Message
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

      fileName = ""
    Finally
      webClient.Dispose()
    End Try

    ' --- Trace --- 
    strTrace = "Finish CTwitter.GetImage with " & fileName
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

    Return fileName

  End Function

  Public Function Authorise(Optional ByVal ReAuthorise As Boolean = False) As Boolean

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.Authorise"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    If ReAuthorise Then
      mstrAccessToken = ""
      mstrOAuthToken = ""

      ' NB To Clear the token from the registry, the user will need to delegate 
      ' access manually from http://twitter.com/settings/applications/:id/revoke

      CreateAuthoriser()

    End If

    ' When the stored tokens already authorise, no browser is shown.
    If Not mTwitterAuthoriser.IsAuthorized Then

      ' --- Trace --- 
      strTrace = "Authorising..."
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

      Try

        mTwitterAuthoriser.Authorize()

      Catch ex As Exception

        msLastError.Clear()
        msLastError.Append(ex.Message)

        ' --- Trace --- 
        strTrace = "Authorisation error : " & ex.Message
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)

        ' This return skips the outdent at the end, so the trace is outdented here to keep the
        ' indentation balanced.
        strTrace = "Finish CTwitter.Authorise"
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
        ' --- End of Trace --- 

        Return False

      End Try

    End If

    ' --- Trace --- 
    strTrace = "Authorised"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
    ' --- End of Trace --- 

    mstrAccessToken = mTwitterAuthoriser.Credentials.AccessToken
    mstrOAuthToken = mTwitterAuthoriser.Credentials.OAuthToken

    ' --- Trace --- 
    strTrace = "Saving reg tokens"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
    ' --- End of Trace --- 

    WriteRegAccessTokens()

    ' --- Trace --- 
    strTrace = "Finish CTwitter.Authorise"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

    Return mTwitterAuthoriser.IsAuthorized

  End Function

  Public Sub New()

  End Sub

  ''' <summary>
  ''' ConsumerKey, ConsumerSecret and AuthRegKey must be set before this call. Otherwise the
  ''' authoriser is built from empty values and the tokens go to an unprefixed key.
  ''' </summary>
  Public Function Initialise() As Boolean

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.Initialise"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    msLastError.Clear()

    Try

      ' The tokens must be read before CreateAuthoriser, because the credentials copy them when
      ' they are built.
      ReadRegAccessTokens()

      ' The form must exist before Authorise, because GoToTwitterAuthorization and GetPin both use
      ' it.
      mfrmBrowser = New frmBrowser

      CreateAuthoriser()

      Initialise = Authorise()

    Catch ex As Exception

      ' --- Trace --- 
      strTrace = "Error : " & ex.Message
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
      ' --- End of Trace --- 

      msLastError.Append(ex.Message)

      Initialise = False

    End Try

    ' --- Trace --- 
    strTrace = "Finish CTwitter.Initialise"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

  End Function

  Private Sub CreateAuthoriser()

    ' --- Trace --- 
    Dim strTrace As String = "Start CTwitter.CreateAuthoriser"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    mTwitterAuthoriser = New PinAuthorizer
    ' Authorise(True) calls this again, replacing the authoriser and its credentials completely.
    mTwitterAuthoriser.UseCompression = True

    ' --- Trace --- 
    strTrace = "Setting credentials"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.None)
    ' --- End of Trace --- 

    mTwitterAuthoriser.Credentials = New InMemoryCredentials With
                                     {.ConsumerKey = mstrConsumerKey,
                                      .ConsumerSecret = mstrConsumerSecret,
                                      .OAuthToken = mstrOAuthToken,
                                      .AccessToken = mstrAccessToken}

    mTwitterAuthoriser.OAuthAccessTokenUrl = "https://api.twitter.com/oauth/access_token"
    mTwitterAuthoriser.OAuthAuthorizeUrl = "https://api.twitter.com/oauth/authorize"
    mTwitterAuthoriser.OAuthRequestTokenUrl = "https://api.twitter.com/oauth/request_token"
    mTwitterAuthoriser.GoToTwitterAuthorization = AddressOf GoToTwitterAuthorization
    mTwitterAuthoriser.GetPin = AddressOf GetPin

    ' --- Trace --- 
    strTrace = "Finish CTwitter.CreateAuthoriser"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

  End Sub

#End Region

#Region "Properties"

  ReadOnly Property LastError As String
    Get

      Return msLastError.ToString

    End Get
  End Property

  ''' <summary>
  ''' Setting this changes the field only. The authoriser picks up the new value the next time
  ''' CreateAuthoriser runs.
  ''' </summary>
  Property AccessToken As String
    Get
      Return mstrAccessToken
    End Get
    Set(ByVal value As String)
      mstrAccessToken = value
    End Set
  End Property

  Property ConsumerKey As String
    Get
      Return mstrConsumerKey
    End Get
    Set(ByVal value As String)
      mstrConsumerKey = value
    End Set
  End Property

  Property ConsumerSecret As String
    Get
      Return mstrConsumerSecret
    End Get
    Set(ByVal value As String)
      mstrConsumerSecret = value
    End Set
  End Property

  Property AuthRegKey As String
    Get
      Return mstrAuthRegKey
    End Get
    Set(ByVal value As String)
      ' The getter returns the full prefixed path. Assigning that value back therefore nests the
      ' prefix twice.
      mstrAuthRegKey = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Tweeter\" & value
      Dim strMessage As String = "Set AuthRegKey - " & mstrAuthRegKey
      ___PSDebug.Append(strMessage, DebugMode.Normal, DebugIndent.None)
    End Set
  End Property

  Public Enum enTweetStatus
    OK
    Failed
  End Enum

  Property SilentMode As Boolean
    Get
      Return mbSilentMode
    End Get
    Set(ByVal value As Boolean)
      mbSilentMode = value
    End Set
  End Property

#End Region

#Region "EventHandlers"

  Private Sub GoToTwitterAuthorization(ByVal pagelink As String)

    '********************************************************************************
    'Purpose:   Add a method to go to the ppage that asks the user to authorize
    '           your application - this method is for PIN authorization
    'Inputs:    pagelink
    '           The page of twitter that will handle the authorization
    '********************************************************************************

    ' --- Trace --- 
    Dim strTrace As String = "Start GoToTwitterAuthorization"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    mfrmBrowser.NavigateTo(pagelink)

    ' ShowDialog blocks until the form closes, so the PIN has been entered by the time the
    ' authoriser calls GetPin.
    mfrmBrowser.ShowDialog()

    ' --- Trace --- 
    strTrace = "Finish GoToTwitterAuthorization"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
    ' --- End of Trace --- 

  End Sub

  '/// <summary>
  '/// Add a method to prompt the user for
  '/// PIN during follow-up step after web
  '/// browser send user to Twitter's web
  '/// site to allow your application
  '/// (same as OAuth key) to access
  '/// his/her Twitter account.  The PIN
  '/// will be used to get the Access Token
  '/// and a subsequent Access Secret.
  '/// </summary>
  '/// <returns>PIN from Twitter</returns>

  Private Function GetPin() As String

    ' --- Trace --- 
    Dim strTrace As String = "Start GetPin"
    ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Indent)
    ' --- End of Trace --- 

    If mfrmBrowser IsNot Nothing Then

      ' An empty PIN makes Authorize fail, and Authorise catches that failure and returns False.
      If mfrmBrowser.Cancelled Then

        ' --- Trace --- 
        strTrace = "Finish GetPin - Browser Cancelled"
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
        ' --- End of Trace --- 

        Return ""

      Else

        ' --- Trace --- 
        strTrace = "Finish GetPin - OK"
        ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
        ' --- End of Trace --- 

        Return mfrmBrowser.txtPIN.Text

      End If

    Else

      ' --- Trace --- 
      strTrace = "Finish GetPin - No Browser"
      ___PSDebug.Append(strTrace, DebugMode.Normal, DebugIndent.Outdent)
      ' --- End of Trace --- 

      Return ""

    End If


  End Function

#End Region

End Class
