''' <summary>
''' Wraps a Boolean as content of kind 6. Assign turns many other content kinds into a flag, mostly
''' through Convert.ToBoolean, so a numeric source becomes True when it is non-zero and False at
''' zero. Any kind not listed raises ArgumentOutOfRangeException, after the source's attributes have
''' already been copied.
''' </summary>
Friend NotInheritable Class BoolValue
  Inherits ContentBase

  Private _flag As Boolean

  Public Function GetFlag() As Boolean
    Return _flag
  End Function

  Public Sub SetFlag(value As Boolean)
    _flag = value
  End Sub

  Public Overrides Function GetBoxedValue() As Object
    Return GetFlag()
  End Function

  Public Overrides Sub SetBoxedValue(value As Object)
    ' Convert.ToBoolean maps any non-zero number to True, parses the strings "True" and "False" in
    ' any letter case, and raises FormatException for other strings.
    SetFlag(Convert.ToBoolean(value))
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 6
  End Function

  Public Overrides Function Assign(expr As ContentBase) As ContentBase
    CopyAttributesFrom(expr.GetAttributes)
    Select Case expr.GetKind
      Case 6
        Me.SetFlag(DirectCast(expr, BoolValue).GetFlag)
      Case 16
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, CountValue).GetCount))
      Case 19
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, LengthValue).GetLength))
      Case 3
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, ShortValue).GetValue))
      Case 22
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, OffsetValue).GetOffset))
      Case 17
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, SizeValue).GetSize))
      Case 14
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, CodeValue).GetCode))
      Case 23
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, PointerValue).GetPointer))
      Case 2
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, NameValue).GetContent))
      Case 18
        ' An array reference is not converted; the flag only records whether a reference is
        ' present.
        Me.SetFlag(DirectCast(expr, ArrayRef).GetReference IsNot Nothing)
      Case 8
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, ScaleValue).GetScale))
      Case 11
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, IndexValue).GetIndex))
      Case 1
        ' If GetText yields a String, only a spelling of True or False parses; a digit string such
        ' as "1" raises FormatException.
        Me.SetFlag(Convert.ToBoolean(DirectCast(expr, TextValue).GetText))
      Case Else
        Throw New ArgumentOutOfRangeException
    End Select
    Return Me
  End Function

  Public Overrides Function Clone() As ContentBase
    Dim r As New BoolValue
    r.SetFlag(Me.GetFlag)
    r.CopyAttributesFrom(Me.GetAttributes)
    Return r
  End Function
End Class
