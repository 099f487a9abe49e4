Public Enum DebugMode
  Normal
End Enum

Public Enum DebugIndent
  None
  Indent
  Outdent
End Enum

''' <summary>
''' The trace that CTwitter writes as it runs. Each line goes to System.Diagnostics.Trace.
''' </summary>
Public Module ___PSDebug

  Public Sub Append(ByVal strText As String, ByVal Mode As DebugMode, ByVal Indent As DebugIndent)

    If Indent = DebugIndent.Outdent Then Trace.Unindent()

    Trace.WriteLine(strText)

    If Indent = DebugIndent.Indent Then Trace.Indent()

  End Sub

  Public Sub AppendException(ByVal Mode As DebugMode, ByVal ex As Exception)

    Trace.WriteLine(ex.Message & vbCrLf & ex.StackTrace)

  End Sub

End Module
