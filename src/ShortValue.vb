''' <summary>
''' Stores a 16-bit signed integer as content of kind 3. SetBoxedValue and Assign narrow many
''' numeric and content kinds into that Short, so a source outside -32768 to 32767 cannot be stored.
''' Clone copies the value together with the attributes.
''' </summary>
Friend NotInheritable Class ShortValue
  Inherits ContentBase

  Private _value As Short

  Public Function GetValue() As Short
    Return _value
  End Function

  Public Sub SetValue(value As Short)
    _value = value
  End Sub

  Public Overrides Function GetBoxedValue() As Object
    Return GetValue()
  End Function

  Public Overrides Sub SetBoxedValue(value As Object)
    ' Each branch unboxes with DirectCast, which needs the exact boxed type, so a boxed Integer
    ' never reaches the Long branch.
    If TypeOf value Is Integer Then
      SetValue(CShort(DirectCast(value, Integer)))
      Return
    End If
    If TypeOf value Is Long Then
      SetValue(CShort(DirectCast(value, Long)))
      Return
    End If
    If TypeOf value Is UShort Then
      SetValue(CShort(DirectCast(value, UShort)))
      Return
    End If
    If TypeOf value Is UInteger Then
      SetValue(CShort(DirectCast(value, UInteger)))
      Return
    End If
    If TypeOf value Is ULong Then
      SetValue(CShort(DirectCast(value, ULong)))
      Return
    End If
    ' Floating-point values are truncated toward zero first: 2.7 becomes 2 and -2.7 becomes -2,
    ' whereas CShort alone would round 2.7 to 3.
    If TypeOf value Is Single Then
      SetValue(CShort(Fix(DirectCast(value, Single))))
      Return
    End If
    If TypeOf value Is Double Then
      SetValue(CShort(Fix(DirectCast(value, Double))))
      Return
    End If
    ' All other types fall through to Convert.ToInt16, which parses strings such as "12", maps
    ' Nothing to 0, and throws OverflowException when the value is out of range.
    SetValue(Convert.ToInt16(value))
  End Sub

  Public Overrides Function Clone() As ContentBase
    Dim r As New ShortValue
    r.SetValue(Me.GetValue)
    r.CopyAttributesFrom(Me.GetAttributes)
    Return r
  End Function

  Public Overrides Function GetKind() As Integer
    Return 3
  End Function

  Public Overrides Function Assign(expr As ContentBase) As ContentBase
    CopyAttributesFrom(expr.GetAttributes)
    Select Case expr.GetKind
      Case 6
        ' Convert.ToByte maps True to 1 and False to 0.
        Me.SetValue(Convert.ToByte(DirectCast(expr, BoolValue).GetFlag))
      Case 11
        Me.SetValue(DirectCast(expr, IndexValue).GetIndex)
      Case 8
        Me.SetValue(DirectCast(expr, ScaleValue).GetScale)
      Case 3
        Me.SetValue(DirectCast(expr, ShortValue).GetValue)
      Case 16
        Me.SetValue(DirectCast(expr, CountValue).GetCount)
      Case 19
        Me.SetValue(DirectCast(expr, LengthValue).GetLength)
      Case 1
        Me.SetValue(Convert.ToInt16(DirectCast(expr, TextValue).GetText))
      Case 14
        Me.SetValue(DirectCast(expr, CodeValue).GetCode)
      Case 22
        Me.SetValue(DirectCast(expr, OffsetValue).GetOffset)
      Case 17
        Me.SetValue(DirectCast(expr, SizeValue).GetSize)
      Case 24
        Me.SetValue(DirectCast(expr, DoubleValue).GetDoubleValue)
      Case 4
        Me.SetValue(DirectCast(expr, ByteValue).GetByte)
      Case 23
        Me.SetValue(CShort(CInt(DirectCast(expr, PointerValue).GetPointer)))
      Case 18
        Me.SetValue(Convert.ToInt16(DirectCast(expr, ArrayRef).GetReference))
      Case Else
        Throw New ArgumentOutOfRangeException
    End Select
    Return Me
  End Function
End Class
