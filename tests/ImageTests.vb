Imports System.IO
Imports Xunit

Public Class ImageTests

  <Fact>
  Public Sub GetImageDownloadsToATempFileWithTheUrlsExtension()
    Dim source As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
    File.WriteAllBytes(source, {137, 80, 78, 71, 1, 2, 3})

    ' A file URL keeps the test off the network; the returned path must keep the .png extension
    ' and hold the same bytes, while the .txt link gives an empty string.
    Dim local As String = New CTwitter().GetImage(New Uri(source).AbsoluteUri)

    Assert.EndsWith(".png", local)
    Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(local))
    Assert.Equal("", New CTwitter().GetImage("file:///tmp/notes.txt"))
  End Sub

End Class
