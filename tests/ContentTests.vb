Imports System.Windows.Forms

''' <summary>
''' Content values, the byte store and the small parts.
''' </summary>
Public Class ContentTests
  <Fact>
  Public Sub AssignConvertsAsEachKindSays()
    Dim flag As New BoolValue
    Dim count As New CountValue
    Assert.False(flag.Assign(count).GetBoxedValue)
    Dim length As New LengthValue
    length.SetLength(-1)
    Assert.True(flag.Assign(length).GetBoxedValue)
    Dim number As New ShortValue
    Assert.Equal(CShort(-1), number.Assign(length).GetBoxedValue)
    Assert.Equal(CShort(1), number.Assign(flag).GetBoxedValue)
    Dim real As New DoubleValue
    real.SetDoubleValue(2.5)
    Assert.Equal(CShort(2), number.Assign(real).GetBoxedValue)
    real.SetDoubleValue(3.5)
    Assert.Equal(CShort(4), number.Assign(real).GetBoxedValue)
    number.SetBoxedValue(-2.7)
    Assert.Equal(CShort(-2), number.GetValue)
    number.SetBoxedValue(2.7D)
    Assert.Equal(CShort(3), number.GetValue)
    Dim reference As New ArrayRef
    reference.SetReference({1, 2})
    Assert.Same(reference.GetReference, New ArrayValue().Assign(reference).GetBoxedValue)
  End Sub

  <Fact>
  Public Sub AnUnlistedKindThrowsAfterTheAttributesAreCopiedAndACloneOwnsItsAttributes()
    Dim source As New ArrayValue
    source.GetAttributes()("x") = 1
    For Each target As ContentBase In {New BoolValue, New ShortValue, New FieldValue, New NodeHolder, New MethodSnapshot}
      Assert.Throws(Of ArgumentOutOfRangeException)(Function() target.Assign(source))
      Assert.Equal(1, target.GetAttributes()("x"))
      Dim copy As ContentBase = target.Clone
      Assert.Equal(target.GetBoxedValue, copy.GetBoxedValue)
      copy.GetAttributes()("x") = 2
      Assert.Equal(1, target.GetAttributes()("x"))
    Next
    Dim method As New MethodSnapshot
    method.SetBoxedValue(GetType(ContentTests).GetMethod("AssignConvertsAsEachKindSays"))
    Assert.Same(method.GetMethod, CType(New MethodSnapshot().Assign(method), MethodSnapshot).GetMethod)
  End Sub

  <Fact>
  Public Sub ByteBufferPadsWithZerosGivesBackWhatWasWrittenAndThrowsAfterDispose()
    Dim buffer As New ByteBuffer
    Dim value As Byte = 7
    buffer.WriteAt(5, value)
    Assert.Equal(6, buffer.Count)
    buffer.ReadAt(5, value)
    Assert.Equal(7, value)
    buffer.ReadAt(2, value)
    Assert.Equal(0, value)
    buffer.Clear()
    Assert.Equal(0, buffer.Count)
    buffer.Dispose()
    Assert.Throws(Of NullReferenceException)(Function() buffer.Count)
  End Sub

  <Fact>
  Public Sub SmallPartsDoWhatTheirCodeSays()
    Assert.True(SequenceComparer.SequenceEquals({1, 2}, {1, 2}))
    Assert.False(SequenceComparer.SequenceEquals({1, 2}, {1, 3}))
    Assert.False(SequenceComparer.SequenceEquals({1}, Nothing))
    Dim common As String = Nothing
    Assert.Equal(3, LocalizationHelper.LongestCommonSubstring("abcde", "xbcdy", common))
    Assert.Equal("bcd", common)
    Assert.Equal("some text", LocalizationHelper.TranslateText("some text"))
    Using form As New Form With {.Text = "title"}
      LocalizationHelper.ApplyLanguage(form)
      Assert.Equal("title", form.Text)
    End Using
    ' The "&H" prefix is a hidden string, so the first pair fails to convert and the rest comes back.
    Assert.Equal("4243", HexStringDecoder.DecodeHexString("414243", False))
  End Sub
End Class
