' Usage: PelviRix.Example.exe KEY SECRET COMMAND [ARGS]
'   post TEXT | latest USER | since USER ID | image URL | reauth
Module Program

  Function Main(ByVal args As String()) As Integer

    ' AuthRegKey names the registry key where the sign-in tokens are kept, so a later run can sign
    ' in without the dialog.
    Dim twitter As New CTwitter With {.ConsumerKey = args(0), .ConsumerSecret = args(1), .AuthRegKey = "Example"}

    ' Initialise may show the sign-in dialog; when it fails, LastError holds the reason and the
    ' exit code is 1.
    If Not twitter.Initialise() Then
      Console.WriteLine("False: " & twitter.LastError)
      Return 1
    End If

    ' An unknown command prints nothing and still returns 0.
    Select Case args(2)
      Case "post"
        Dim posted As Boolean = twitter.PostTweet(args(3))
        Console.WriteLine(posted & If(posted, "", ": " & twitter.LastError))
      Case "latest"
        Dim tweet As CTwitter.PsqTweet = twitter.GetLatestTweet(args(3))
        Console.WriteLine(String.Join(vbTab, tweet.Status, tweet.DateCreated, tweet.User, tweet.Text))
      Case "since"
        ' args(3) is the user and args(4) the ID; each post after that ID is printed on its own
        ' tab-separated line.
        For Each tweet In twitter.GetTweetsSinceID(args(3), args(4))
          Console.WriteLine(String.Join(vbTab, tweet.ID, tweet.DateCreated, tweet.Text, tweet.LocalImagePath))
        Next
      Case "image"
        Console.WriteLine(twitter.GetImage(args(3)))
      Case "reauth"
        Console.WriteLine(twitter.Authorise(True))
    End Select

    Return 0

  End Function

End Module
