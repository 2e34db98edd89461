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

  ' A translation table held in a dictionary.
  Private NotInheritable Class Table
    Inherits Resources.ResourceManager

    Public Overrides Function GetString(name As String) As String
      Dim entries As New Dictionary(Of String, String) From {{"Start", "Beginnen"}, {"stop", "Halt"}}
      Return If(entries.ContainsKey(name), entries(name), Nothing)
    End Function
  End Class

  <Fact>
  Public Sub LocalizationHelperFindsTheEarliestLongestRunAndTranslatesThroughItsFallbacks()
    Dim run As String = Nothing
    Assert.Equal(3, LocalizationHelper.LongestCommonSubstring("abcde", "xbcdy", run))
    Assert.Equal("bcd", run)
    Assert.Equal(3, LocalizationHelper.LongestCommonSubstring("abxbcd", "bcd", run))
    Assert.Equal("bcd", run)
    Assert.Equal(2, LocalizationHelper.LongestCommonSubstring("abxcd", "abcd", run))
    Assert.Equal("ab", run)
    Assert.Equal(0, LocalizationHelper.LongestCommonSubstring("abc", Nothing, run))
    Assert.Equal("", run)
    LocalizationHelper.Translations = New Table
    Try
      ' The exact key, the key without the removed part, the lower-cased key, then line by line.
      Assert.Equal({"Beginnen", "Beginnen", "Halt", "Beginnen" & "1984656773" & " x " & "1984656773" & "Halt"},
        {"Start", "Sta1984636400rt", "STOP", "Start" & vbCr & " x " & vbCr & " stop "}.Select(AddressOf LocalizationHelper.TranslateText))
    Finally
      LocalizationHelper.Translations = Nothing
    End Try
  End Sub
End Class
