' Keeps bytes in a List(Of Byte), handing each byte and its index to EncodeByte when written and
' to DecodeByte when read, so the stored form may differ from what callers pass; writing past the
' end fills the gap first.
Partial Friend NotInheritable Class ByteBuffer
    Implements ByteStoreBase
    Implements IDisposable

    Private value As List(Of Byte) = New List(Of Byte)
    Public ReadOnly Property Count As Integer Implements ByteStoreBase.Count
        Get
            Count = value.Count
        End Get
    End Property
    Public Sub Clear() Implements ByteStoreBase.Clear
        value.Clear()
    End Sub
    Public Function Clone() As ByteStoreBase Implements ByteStoreBase.Clone
        Return New ByteBuffer With {.value = New List(Of Byte)(value)}
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
        ' After Dispose the list is Nothing, so any later call on this buffer throws
        ' NullReferenceException.
        value = Nothing
    End Sub
    Public Sub ReadAt(index As Integer, ByRef value As Byte) Implements ByteStoreBase.ReadAt
        value = DecodeByte(Me.value(index), index)
    End Sub
    Public Sub WriteAt(index As Integer, ByRef value As Byte) Implements ByteStoreBase.WriteAt
        Dim count As Integer = Me.value.Count
        ' Pads with encoded zeros until the index is reached: with Count 2 and index 4, positions
        ' 2 and 3 receive EncodeByte(0, 2) and EncodeByte(0, 3), then the value is appended at 4.
        Do
            If count > index Then
                Me.value(index) = EncodeByte(value, index)
                Exit Do
            ElseIf count = index Then
                Me.value.Add(EncodeByte(value, count))
                Exit Do
            End If
            Me.value.Add(EncodeByte(0, count))
            count += 1
        Loop
    End Sub

End Class
