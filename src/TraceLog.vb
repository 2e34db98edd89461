''' <summary>
''' An empty logger whose calls the Conditional attribute removes unless DEBUG is defined.
''' </summary>
Friend NotInheritable Class TraceLog

  <Conditional("DEBUG")>
  Public Shared Sub LogDebug(message As String)
  End Sub
End Class
