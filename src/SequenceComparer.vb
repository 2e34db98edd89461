Friend Module SequenceComparer

  ''' <summary>
  ''' Equal means the same reference, or the same length with matching elements in order. Nothing
  ''' equals only Nothing.
  ''' </summary>
  Public Function SequenceEquals(ByVal a() As Integer, ByVal b() As Integer) As Boolean
    'special cases
    If a Is b Then Return True
    If a Is Nothing OrElse b Is Nothing Then Return False

    'general case
    If a.Length <> b.Length Then Return False

    'use generalized pointwise array comparison
    For i As Integer = 0 To a.Length - 1
      If a(i) <> b(i) Then Return False
    Next

    'if we get here, then the arrays are equal
    Return True
  End Function
End Module
