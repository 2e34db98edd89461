' Wraps a MethodBase as content of kind 0, exposing it through typed accessors, as the boxed value
' and as its native function pointer. Assign accepts only other kind-0 content, and Clone yields a
' new snapshot with the same method and copied attributes.
Imports System.Reflection

Friend NotInheritable Class MethodSnapshot
    Inherits ContentBase

    Private m_value As MethodBase
    Public Function GetMethod() As MethodBase
        Return m_value
    End Function
    Public Sub SetMethod(value As MethodBase)
        m_value = value
    End Sub
    Public Function GetFunctionPointer() As IntPtr
        ' Throws NullReferenceException while no method has been set.
        Return GetMethod().MethodHandle.GetFunctionPointer()
    End Function
    Public Overrides Function GetBoxedValue() As Object
        Return GetMethod()
    End Function
    Public Overrides Sub SetBoxedValue(value As Object)
        ' A non-MethodBase argument throws InvalidCastException; Nothing is stored as is.
        SetMethod(CType(value, MethodBase))
    End Sub

    Public Overrides Function GetKind() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' CopyAttributesFrom runs before the kind check, so it has already taken effect when a kind other than 0
    ''' throws.
    ''' </summary>
    Public Overrides Function Assign(other As ContentBase) As ContentBase
        CopyAttributesFrom(other.GetAttributes())
        Select Case other.GetKind()
            Case 0
                SetMethod(CType(other, MethodSnapshot).GetMethod())
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
        Return Me
    End Function

    Public Overrides Function Clone() As ContentBase
        Dim result As New MethodSnapshot
        ' The clone refers to the same MethodBase object rather than a copy of it.
        result.SetMethod(m_value)
        result.CopyAttributesFrom(GetAttributes())
        Return result
    End Function
End Class
