' Pairs a target object with a reflected FieldInfo, so content of kind 7 can name one field on one
' instance. Assign and Clone copy both references, which leaves the target object shared, and
' Assign accepts only another kind-7 value.
Imports System.Reflection

Friend NotInheritable Class FieldValue
  Inherits ContentNode

  Private _target As Object
  Private _field As System.Reflection.FieldInfo

  Public Function GetTarget() As Object
    Return _target
  End Function

  Public Sub SetTarget(value As Object)
    _target = value
  End Sub

  Public Function GetField() As System.Reflection.FieldInfo
    Return _field
  End Function

  Public Sub SetField(value As System.Reflection.FieldInfo)
    _field = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 7
  End Function

  Public Overrides Function Assign(expr As ContentBase) As ContentBase
    CopyAttributesFrom(expr.GetAttributes)
    Select Case expr.GetKind
      ' Target and field are both taken from the same source, so the pair always stays matched.
      Case 7
        Me.SetTarget(DirectCast(expr, FieldValue).GetTarget)
        Me.SetField(DirectCast(expr, FieldValue).GetField)
      Case Else
        Throw New ArgumentOutOfRangeException
    End Select
    Return Me
  End Function

  Public Overrides Function Clone() As ContentBase
    Dim r As New FieldValue
    r.SetTarget(Me.GetTarget)
    r.SetField(Me.GetField)
    r.CopyAttributesFrom(Me.GetAttributes)
    Return r
  End Function
End Class
