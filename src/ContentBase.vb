''' <summary>
''' Root of the typed content values: each subclass reports a kind number. Unless a subclass
''' overrides them, assigning, cloning and setting a boxed value throw NotSupportedException, and
''' reading one gives Nothing.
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

  Public Sub CopyAttributesFrom(attributes As Dictionary(Of String, Object))
    ' Takes a new dictionary, so later changes on either side stay apart.
    _attributes = New Dictionary(Of String, Object)(attributes)
  End Sub
End Class

Friend MustInherit Class ContentNode
  Inherits ContentBase
End Class
