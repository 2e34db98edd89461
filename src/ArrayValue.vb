''' <summary>
''' Holds a System.Array as content of kind 20, together with the attributes inherited from
''' ContentBase. SetArray stores the reference it is given, so Clone and Assign share the same array
''' object rather than copying its elements.
''' </summary>
Friend NotInheritable Class ArrayValue
  Inherits ContentBase

  Private _array As System.Array

  Public Function GetArray() As System.Array
    Return _array
  End Function

  Public Sub SetArray(value As System.Array)
    _array = value
  End Sub

  Public Overrides Function GetBoxedValue() As Object
    Return GetArray()
  End Function

  Public Overrides Sub SetBoxedValue(value As Object)
    SetArray(DirectCast(value, Array))
  End Sub

  Public Overrides Function Clone() As ContentBase
    Dim r As New ArrayValue
    r.SetArray(Me.GetArray)
    r.CopyAttributesFrom(Me.GetAttributes)
    Return r
  End Function

  Public Overrides Function GetKind() As Integer
    Return 20
  End Function

  Public Overrides Function Assign(expr As ContentBase) As ContentBase
    ' Attributes are copied before the kind is checked, so a source of any other kind than 18 or
    ' 20 still overwrites them before ArgumentOutOfRangeException is thrown.
    CopyAttributesFrom(expr.GetAttributes)
    Select Case expr.GetKind
      Case 18
        Me.SetArray(DirectCast(expr, ArrayRef).GetReference)
      Case 20
        Me.SetArray(DirectCast(expr, ArrayValue).GetArray)
      Case Else
        Throw New ArgumentOutOfRangeException
    End Select
    Return Me
  End Function
End Class
