Friend NotInheritable Class NodeHolder
	Inherits ContentNode
	Private m_target As ContentBase

	Public Function GetTarget() As ContentBase
		Return m_target
	End Function
	Public Sub SetTarget(value As ContentBase)
		m_target = value
	End Sub

	Public Overrides Function GetKind() As Integer
		Return 10
	End Function
	''' <summary>
	''' CopyAttributesFrom runs before the kind check, so it has already taken effect when a kind other than 10
	''' throws ArgumentOutOfRangeException.
	''' </summary>
	Public Overrides Function Assign(other As ContentBase) As ContentBase
		CopyAttributesFrom(other.GetAttributes())
		Select Case other.GetKind()
			Case 10
				SetTarget(CType(other, NodeHolder).GetTarget())
			Case Else
				Throw New System.ArgumentOutOfRangeException
		End Select
		Return Me
	End Function
	Public Overrides Function Clone() As ContentBase
		Dim result As New NodeHolder
		result.SetTarget(GetTarget())
		result.CopyAttributesFrom(GetAttributes())
		Return result
	End Function
End Class
