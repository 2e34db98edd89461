Friend Interface ByteStoreBase
  ReadOnly Property Count As Integer
  Sub Clear()
  Function Clone() As ByteStoreBase
  Sub ReadAt(index As Integer, ByRef value As Byte)
  Sub WriteAt(index As Integer, ByRef value As Byte)
End Interface

Partial Friend NotInheritable Class ByteBuffer
  ' Each byte is stored mixed with the low byte of its own index; DecodeByte undoes it.
  Private Shared Function EncodeByte(value As Byte, index As Integer) As Byte
    Return value Xor CByte(index And &HFF)
  End Function

  Private Shared Function DecodeByte(value As Byte, index As Integer) As Byte
    Return EncodeByte(value, index)
  End Function
End Class

Friend MustInherit Class ItemBase
  Public MustOverride Function GetItemSize() As Byte
End Class
