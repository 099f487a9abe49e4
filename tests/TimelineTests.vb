Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class TimelineTests
  Inherits TwitterTest

  ''' <summary>Signs in with tokens written under the test's registry key, as a past sign-in leaves them.</summary>
  Private Function SignedIn() As CTwitter
    Dim twitter As CTwitter = NewTwitter()
    ' With both tokens written before Initialise, it signs in without the dialog, so no timer is
    ' needed here.
    Registry.SetValue(twitter.AuthRegKey, "AccessToken", "access")
    Registry.SetValue(twitter.AuthRegKey, "OAuthToken", "oauth")
    Assert.True(twitter.Initialise())
    Return twitter
  End Function

  <Fact>
  Public Sub PostedTweetIsTheLatestAndLeavesTheTraceBalanced()
    Dim twitter As CTwitter = SignedIn()
    Trace.Indent() ' an unbalanced outdent at level 0 would not show
    Dim level As Integer = Trace.IndentLevel

    Assert.True(twitter.PostTweet("one"))
    Assert.True(twitter.PostTweet("two"))
    ' PostTweet must undo each trace indent it makes; an equal level after two posts shows its
    ' indents and outdents pair up.
    Assert.Equal(level, Trace.IndentLevel)
    Trace.Unindent()

    ' The stub stores each post under Environment.UserName, so that user's latest post is the last
    ' one posted.
    Dim latest As CTwitter.PsqTweet = twitter.GetLatestTweet(Environment.UserName)
    Assert.Equal(CTwitter.enTweetStatus.OK, latest.Status)
    Assert.Equal("two", latest.Text)
  End Sub

  <Fact>
  Public Sub EmptyPostAndUserWithNoPostsFail()
    Dim twitter As CTwitter = SignedIn()

    Assert.False(twitter.PostTweet(""))
    Assert.NotEmpty(twitter.LastError)
    ' A user with no posts gives a tweet whose Status is Failed rather than an exception.
    Assert.Equal(CTwitter.enTweetStatus.Failed, twitter.GetLatestTweet("nobody").Status)
  End Sub

  <Fact>
  Public Sub TweetsSinceAnIdComeOldestFirstWithTheirPhotos()
    Dim photo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
    File.WriteAllBytes(photo, {137, 80, 78, 71, 4, 5, 6})
    Dim media As String = "<Entities><MediaEntities><MediaEntity><Type>photo</Type><MediaUrl>" &
                          New Uri(photo).AbsoluteUri & "</MediaUrl></MediaEntity></MediaEntities></Entities>"
    ' The store is written out of ID order, so the expected order can only come from sorting by
    ' ID; the two later posts carry a photo entity that points at the local file.
    File.WriteAllText(Environment.GetEnvironmentVariable("TWITTER_STORE"),
      "<ArrayOfStatus>" &
      "<Status><StatusID>1600000000000000007</StatusID><ScreenName>alice</ScreenName><Text>third</Text><CreatedAt>2026-01-03T10:00:00</CreatedAt>" & media & "</Status>" &
      "<Status><StatusID>1600000000000000005</StatusID><ScreenName>alice</ScreenName><Text>first</Text><CreatedAt>2026-01-01T10:00:00</CreatedAt></Status>" &
      "<Status><StatusID>1600000000000000006</StatusID><ScreenName>alice</ScreenName><Text>second</Text><CreatedAt>2026-01-02T10:00:00</CreatedAt>" & media & "</Status>" &
      "</ArrayOfStatus>")
    Dim twitter As CTwitter = SignedIn()

    Dim since As List(Of CTwitter.PsqTweet) = twitter.GetTweetsSinceID("alice", "1600000000000000005")
    Assert.Equal({"second", "third"}, since.Select(Function(t) t.Text))
    ' Each photo post's image is fetched to a local file whose bytes must match the source.
    For Each tweet In since
      Assert.Equal(File.ReadAllBytes(photo), File.ReadAllBytes(tweet.LocalImagePath))
    Next

    ' An ID that is not a number gives every post of the user, oldest first.
    Assert.Equal({"first", "second", "third"}, twitter.GetTweetsSinceID("alice", "abc").Select(Function(t) t.Text))
  End Sub

End Class
