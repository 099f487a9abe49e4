''' <summary>
''' The sign-in dialog: shows Twitter's authorise page and takes the PIN that it gives.
''' </summary>
Public Class frmBrowser

  Public Property Cancelled As Boolean

  Public Sub NavigateTo(ByVal pagelink As String)

    ' The same form is shown again by Authorise(True), so each sign-in starts afresh.
    Cancelled = False
    txtPIN.Text = ""
    wbBrowser.Navigate(pagelink)

  End Sub

  Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click

    Cancelled = True

  End Sub

End Class
