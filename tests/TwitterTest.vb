Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' The tests share the registry, the TWITTER_STORE variable and the trace, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test its own registry key and its own TWITTER_STORE file.
''' </summary>
Public MustInherit Class TwitterTest

  Protected ReadOnly Key As String = "Tests\" & Guid.NewGuid().ToString("N")
  Protected DialogsShown As Integer

  Public Sub New()
    Environment.SetEnvironmentVariable("TWITTER_STORE", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml"))
  End Sub

  Protected Function NewTwitter(Optional ByVal consumerKey As String = "key") As CTwitter
    Return New CTwitter With {.ConsumerKey = consumerKey, .ConsumerSecret = "secret", .AuthRegKey = Key}
  End Function

  ''' <summary>
  ''' Runs job while a timer answers the sign-in dialog once: it types pin and presses OK, or
  ''' presses Cancel when pin is Nothing.
  ''' </summary>
  Protected Function AnsweringDialog(ByVal pin As String, ByVal job As Func(Of Boolean)) As Boolean
    Using timer As New Timer With {.Interval = 100}
      AddHandler timer.Tick,
        Sub()
          Dim form = Application.OpenForms.OfType(Of frmBrowser)().FirstOrDefault()
          If form Is Nothing Then Return
          timer.Stop()
          DialogsShown += 1
          If pin Is Nothing Then
            form.btnCancel.PerformClick()
          Else
            form.txtPIN.Text = pin
            form.btnOK.PerformClick()
          End If
        End Sub
      timer.Start()
      Return job()
    End Using
  End Function

End Class
