''' <summary>
''' A typed content value. GetKind tells the type; Assign converts from another value, copying its
''' attributes first; Clone gives an equal value with its own copy of the attributes.
''' </summary>
Friend MustInherit Class ContentBase

  Private _attributes As New Dictionary(Of String, Object)

  Public MustOverride Function GetKind() As Integer

  Public Overridable Function Assign(expr As ContentBase) As ContentBase
    Throw New NotSupportedException
  End Function

  Public Overridable Function Clone() As ContentBase
    Throw New NotSupportedException
  End Function

  Public Overridable Function GetBoxedValue() As Object
    Return Nothing
  End Function

  Public Overridable Sub SetBoxedValue(value As Object)
    Throw New NotSupportedException
  End Sub

  Public Function GetAttributes() As Dictionary(Of String, Object)
    Return _attributes
  End Function

  ''' <summary>
  ''' Replaces the attributes with a copy of the given ones, so the two values don't share them.
  ''' </summary>
  Public Sub For_Reuse_CopyAttributesFrom(attributes As Dictionary(Of String, Object))
    _attributes = New Dictionary(Of String, Object)(attributes)
  End Sub
End Class

''' <summary>
''' A content value that refers to something outside itself.
''' </summary>
Friend MustInherit Class ContentNode
  Inherits ContentBase
End Class
