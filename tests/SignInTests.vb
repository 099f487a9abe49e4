Imports Microsoft.Win32
Imports Xunit

Public Class SignInTests
  Inherits TwitterTest

  <Fact>
  Public Sub InitialiseSignsInOnThePinAndNextTimeWithTheStoredTokens()
    Dim twitter As CTwitter = NewTwitter()

    ' The fresh registry key holds no tokens, so Initialise must show the dialog; the timer
    ' answers it, and the new access token is written to the registry.
    Assert.True(AnsweringDialog("1234", AddressOf twitter.Initialise))
    Assert.NotEmpty(twitter.AccessToken)
    Assert.Equal(twitter.AccessToken, Registry.GetValue(twitter.AuthRegKey, "AccessToken", ""))

    Dim again As CTwitter = NewTwitter()
    ' The second instance reads the same registry key, so it signs in from the stored tokens;
    ' DialogsShown staying at 1 shows no dialog appeared.
    Assert.True(AnsweringDialog("1234", AddressOf again.Initialise))
    Assert.Equal(twitter.AccessToken, again.AccessToken)
    Assert.Equal(1, DialogsShown)
  End Sub

  <Fact>
  Public Sub CancelOrAnEmptyConsumerKeyFailsWithLastError()
    Dim twitter As CTwitter = NewTwitter()
    Assert.False(AnsweringDialog(Nothing, AddressOf twitter.Initialise))
    Assert.NotEmpty(twitter.LastError)
    Assert.Equal(1, DialogsShown)

    twitter = NewTwitter("")
    ' With an empty consumer key, sign-in fails before any dialog opens, so the count stays at 1.
    Assert.False(AnsweringDialog("1234", AddressOf twitter.Initialise))
    Assert.NotEmpty(twitter.LastError)
    Assert.Equal(1, DialogsShown)
  End Sub

  <Fact>
  Public Sub AuthoriseAgainShowsTheDialogAndGivesANewToken()
    Dim twitter As CTwitter = NewTwitter()
    Assert.True(AnsweringDialog("1234", AddressOf twitter.Initialise))
    Dim first As String = twitter.AccessToken

    ' A cancelled sign-in does not carry over to the next one on the same dialog.
    Assert.False(AnsweringDialog(Nothing, Function() twitter.Authorise(True)))
    Assert.True(AnsweringDialog("5678", Function() twitter.Authorise(True)))
    Assert.NotEqual(first, twitter.AccessToken)
    Assert.Equal(twitter.AccessToken, Registry.GetValue(twitter.AuthRegKey, "AccessToken", ""))
    ' The three dialogs are the first sign-in, the cancelled one and the one answered with 5678.
    Assert.Equal(3, DialogsShown)
  End Sub

End Class
