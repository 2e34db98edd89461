''' <summary>
''' Holds a single Integer behind a getter and a setter, without validation.
''' </summary>
Friend NotInheritable Class IntHolder

  Private _number As Integer

  Public Function GetNumber() As Integer
    Return _number
  End Function

  Public Sub SetNumber(value As Integer)
    _number = value
  End Sub
End Class
