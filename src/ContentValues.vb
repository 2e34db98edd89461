''' <summary>
''' Value classes that each wrap one private field of a single type behind a getter, and a setter
''' that stores whatever it is given with no range or null checks. Each class returns its own fixed
''' number from GetKind, and the numbers differ between classes. None of them overrides Assign,
''' Clone or the boxed accessors, so those keep the behaviour of ContentBase.
''' </summary>
Friend NotInheritable Class TextValue
  Inherits ContentBase

  Private _text As String

  Public Function GetText() As String
    Return _text
  End Function

  ''' <summary>
  ''' Nothing is kept as given; GetText then returns Nothing rather than an empty string.
  ''' </summary>
  Public Sub SetText(value As String)
    _text = value
  End Sub

  Public Overrides Function GetKind() As Integer
    ' The kind numbers in this file are 1, 2, 4, 8, 11, 14, 16 to 19, 22, 23 and 24; a new class
    ' needs one not yet taken.
    Return 1
  End Function
End Class

Friend NotInheritable Class NameValue
  Inherits ContentBase

  Private _content As String

  Public Function GetContent() As String
    Return _content
  End Function

  Public Sub SetContent(value As String)
    _content = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 2
  End Function
End Class

Friend NotInheritable Class ByteValue
  Inherits ContentBase

  Private _byte As Byte

  Public Function GetByte() As Byte
    Return _byte
  End Function

  Public Sub SetByte(value As Byte)
    _byte = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 4
  End Function
End Class

Friend NotInheritable Class ScaleValue
  Inherits ContentBase

  ''' <summary>
  ''' A Single keeps about seven significant digits, so a value such as 0.1 passed in from a Double
  ''' comes back as the nearest Single, not the same Double.
  ''' </summary>
  Private _scale As Single

  Public Function GetScale() As Single
    Return _scale
  End Function

  Public Sub SetScale(value As Single)
    _scale = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 8
  End Function
End Class

Friend NotInheritable Class IndexValue
  Inherits ContentBase

  Private _index As Integer

  Public Function GetIndex() As Integer
    Return _index
  End Function

  Public Sub SetIndex(value As Integer)
    _index = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 11
  End Function
End Class

Friend NotInheritable Class CodeValue
  Inherits ContentBase

  ''' <summary>
  ''' UShort holds 0 to 65535, and the setter takes the same type, so callers must narrow wider
  ''' values before calling it.
  ''' </summary>
  Private _code As UShort

  Public Function GetCode() As UShort
    Return _code
  End Function

  Public Sub SetCode(value As UShort)
    _code = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 14
  End Function
End Class

Friend NotInheritable Class CountValue
  Inherits ContentBase

  Private _count As Integer

  Public Function GetCount() As Integer
    Return _count
  End Function

  Public Sub SetCount(value As Integer)
    _count = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 16
  End Function
End Class

Friend NotInheritable Class SizeValue
  Inherits ContentBase

  ''' <summary>
  ''' Unlike LengthValue's signed Long, a ULong size cannot be negative.
  ''' </summary>
  Private _size As ULong

  Public Function GetSize() As ULong
    Return _size
  End Function

  Public Sub SetSize(value As ULong)
    _size = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 17
  End Function
End Class

Friend NotInheritable Class ArrayRef
  Inherits ContentBase

  ''' <summary>
  ''' Keeps the caller's array itself, not a copy, so changes made through the caller's reference
  ''' show up through GetReference. Nothing is allowed and is the starting value.
  ''' </summary>
  Private _reference As System.Array

  Public Function GetReference() As System.Array
    Return _reference
  End Function

  Public Sub SetReference(value As System.Array)
    _reference = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 18
  End Function
End Class

Friend NotInheritable Class LengthValue
  Inherits ContentBase

  Private _length As Long

  Public Function GetLength() As Long
    Return _length
  End Function

  Public Sub SetLength(value As Long)
    _length = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 19
  End Function
End Class

Friend NotInheritable Class OffsetValue
  Inherits ContentBase

  ''' <summary>
  ''' UInteger offsets run from 0 to 4294967295, while PointerValue holds a signed Long.
  ''' </summary>
  Private _offset As UInteger

  Public Function GetOffset() As UInteger
    Return _offset
  End Function

  Public Sub SetOffset(value As UInteger)
    _offset = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 22
  End Function
End Class

Friend NotInheritable Class PointerValue
  Inherits ContentBase

  Private _pointer As Long

  Public Function GetPointer() As Long
    Return _pointer
  End Function

  Public Sub SetPointer(value As Long)
    _pointer = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 23
  End Function
End Class

Friend NotInheritable Class DoubleValue
  Inherits ContentBase

  ''' <summary>
  ''' Doubles are stored exactly as given, including NaN and the infinities.
  ''' </summary>
  Private _doubleValue As Double

  Public Function GetDoubleValue() As Double
    Return _doubleValue
  End Function

  Public Sub SetDoubleValue(value As Double)
    _doubleValue = value
  End Sub

  Public Overrides Function GetKind() As Integer
    Return 24
  End Function
End Class
