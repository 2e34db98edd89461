Public Class ContentTests
  <Fact>
  Public Sub AssignConvertsAsEachKindSaysAndCopiesTheAttributes()
    Dim length As New LengthValue
    length.SetLength(-1)
    length.GetAttributes()("x") = 1
    Dim number As New ShortValue
    Assert.Equal(CShort(-1), number.Assign(length).GetBoxedValue)
    Assert.True(New BoolValue().Assign(length).GetBoxedValue)
    Dim copy As ContentBase = number.Clone
    copy.GetAttributes()("x") = 2
    Assert.Equal(1, number.GetAttributes()("x"))
    Dim real As New DoubleValue
    real.SetDoubleValue(2.5)
    Assert.Equal(CShort(2), number.Assign(real).GetBoxedValue)
    Assert.Throws(Of ArgumentOutOfRangeException)(Function() number.Assign(New ArrayValue))
  End Sub

  <Fact>
  Public Sub UtilitiesAndTheLocalizationHelperDoWhatTheirCodeSays()
    Dim buffer As New ByteBuffer
    buffer.WriteAt(5, 7)
    Dim value As Byte
    buffer.ReadAt(5, value)
    Assert.Equal({6, 7}, {buffer.Count, value})
    Assert.False(SequenceComparer.SequenceEquals({1, 2}, {1, 3}))
    Assert.Equal("title", LocalizationHelper.TranslateText("title"))
    ' The "&H" prefix is a hidden string, so the first pair fails to convert and the rest comes back.
    Assert.Equal("4243", HexStringDecoder.DecodeHexString("414243", False))
  End Sub
End Class
