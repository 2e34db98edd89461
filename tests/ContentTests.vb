''' <summary>
''' Checks how content values convert when assigned from one another, which pairings are refused
''' with ArgumentOutOfRangeException, and that attributes are copied rather than shared. The other
''' tests run a byte buffer, a sequence comparison, a hex decode and the localization helper. The
''' helper's longest-common-run search and translation fallbacks are driven through a
''' dictionary-backed table that is set for one test only.
''' </summary>
Public Class ContentTests
  ''' <summary>
  ''' Builds through the parameterless constructor, applies the setter, and returns the subclass
  ''' type so its own getters stay callable.
  ''' </summary>
  Private Shared Function Value(Of T As {ContentBase, New})(setter As Action(Of T)) As T
    Dim result As New T
    setter(result)
    Return result
  End Function

  <Fact>
  Public Sub EachValueClassAssignsTheKindsItListsAndRefusesTheRest()
    Dim three() As ContentBase = {Value(Of IndexValue)(Sub(v) v.SetIndex(3)), Value(Of ShortValue)(Sub(v) v.SetValue(3)),
      Value(Of CountValue)(Sub(v) v.SetCount(3)), Value(Of LengthValue)(Sub(v) v.SetLength(3)), Value(Of CodeValue)(Sub(v) v.SetCode(3)),
      Value(Of OffsetValue)(Sub(v) v.SetOffset(3)), Value(Of SizeValue)(Sub(v) v.SetSize(3)), Value(Of PointerValue)(Sub(v) v.SetPointer(3)),
      Value(Of ScaleValue)(Sub(v) v.SetScale(3))}
    ' Each of the nine values holding 3 must become 3S in a ShortValue and True in a BoolValue.
    Assert.All(three, Sub(source) Assert.Equal({3S, True}, {New ShortValue().Assign(source).GetBoxedValue, New BoolValue().Assign(source).GetBoxedValue}))
    ' True is 1, Nothing is 0, and a Double rounds half to even.
    Dim truth As BoolValue = Value(Of BoolValue)(Sub(v) v.SetFlag(True))
    Dim text As TextValue = Value(Of TextValue)(Sub(v) v.SetText("3"))
    Assert.Equal({1S, 0S, 2S, 3S, 3S}, {truth, New ArrayRef, Value(Of DoubleValue)(Sub(v) v.SetDoubleValue(2.5)), Value(Of ByteValue)(Sub(v) v.SetByte(3)), text}.Select(Function(source) New ShortValue().Assign(source).GetBoxedValue))
    text.SetText("True")
    ' Results in order: text "True", name "True", an ArrayRef with no array (False), the true
    ' flag, and an ArrayRef holding {0}, which is True although its one element is 0.
    Assert.Equal({True, True, False, True, True}, {text, Value(Of NameValue)(Sub(v) v.SetContent("True")), New ArrayRef, truth, Value(Of ArrayRef)(Sub(v) v.SetReference({0}))}.Select(Function(source) New BoolValue().Assign(source).GetBoxedValue))
    ' Arrays, fields, nodes and methods take only their own kinds; an ArrayValue takes an ArrayRef's array too.
    Dim numbers() As Integer = {1}
    ' Assert.Same checks identity, so these prove the array, target or method is passed on, not
    ' copied.
    Assert.Same(numbers, New ArrayValue().Assign(Value(Of ArrayRef)(Sub(v) v.SetReference(numbers))).GetBoxedValue)
    Assert.Same(numbers, New ArrayValue().Assign(Value(Of ArrayValue)(Sub(v) v.SetArray(numbers))).GetBoxedValue)
    Assert.Same(numbers, CType(New FieldValue().Assign(Value(Of FieldValue)(Sub(v) v.SetTarget(numbers))), FieldValue).GetTarget)
    Assert.Same(truth, CType(New NodeHolder().Assign(Value(Of NodeHolder)(Sub(v) v.SetTarget(truth))), NodeHolder).GetTarget)
    Dim method As Reflection.MethodBase = Reflection.MethodBase.GetCurrentMethod
    Assert.Same(method, New MethodSnapshot().Assign(Value(Of MethodSnapshot)(Sub(v) v.SetMethod(method))).GetBoxedValue)
    ' A refused kind still copies the attributes first, apart from the source's; so does a clone.
    Dim name As New NameValue
    name.GetAttributes()("x") = 1
    Dim number As New ShortValue
    Dim refusals() As ContentBase = {number, name, New BoolValue, New DoubleValue, New BoolValue, New ByteValue, New ArrayValue, three(0),
      New FieldValue, New NodeHolder, New NodeHolder, New FieldValue, New MethodSnapshot, truth}
    ' Takes the array two at a time: each even entry is assigned from the next, giving seven
    ' refused pairs. The length must stay even.
    For pair As Integer = 0 To refusals.Length - 1 Step 2
      Assert.Throws(Of ArgumentOutOfRangeException)(Function() refusals(pair).Assign(refusals(pair + 1)))
    Next
    name.GetAttributes()("x") = 2
    number.Clone.GetAttributes()("x") = 3
    ' number took x = 1 from name during its refused Assign; setting name's value to 2 and the
    ' clone's to 3 leaves it at 1.
    Assert.Equal(1, number.GetAttributes()("x"))
  End Sub

  <Fact>
  Public Sub UtilitiesAndTheLocalizationHelperDoWhatTheirCodeSays()
    Dim buffer As New ByteBuffer
    buffer.WriteAt(5, 7)
    Dim value As Byte
    buffer.ReadAt(5, value)
    ' Writing index 5 grows Count to 6, and the clone keeps its byte after Clear on the original.
    Assert.Equal({6, 7}, {buffer.Count, value})
    Dim copy As ByteStoreBase = buffer.Clone
    buffer.Clear()
    copy.ReadAt(5, value)
    Assert.Equal({6, 7}, {copy.Count, value})
    Assert.False(SequenceComparer.SequenceEquals({1, 2}, {1, 3}))
    Assert.Equal("title", LocalizationHelper.TranslateText("title"))
    ' The "&H" prefix is a hidden string, so the first pair fails to convert and the rest comes back.
    Assert.Equal("4243", HexStringDecoder.DecodeHexString("414243", False))
  End Sub

  ' A translation table held in a dictionary.
  Private NotInheritable Class Table
    Inherits Resources.ResourceManager

    Public Overrides Function GetString(name As String) As String
      ' Keys match exactly, so "STOP" reaches "stop" only through lower-casing.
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
    ' "ab" and "cd" are both common runs of 2; the earlier one wins.
    Assert.Equal(2, LocalizationHelper.LongestCommonSubstring("abxcd", "abcd", run))
    Assert.Equal("ab", run)
    ' A Nothing input gives 0 and an empty run, not Nothing.
    Assert.Equal(0, LocalizationHelper.LongestCommonSubstring("abc", Nothing, run))
    Assert.Equal("", run)
    LocalizationHelper.Translations = New Table
    Try
      ' The exact key, the key without the removed part, the lower-cased key, then line by line.
      Assert.Equal({"Beginnen", "Beginnen", "Halt", "Beginnen" & "1984656773" & " x " & "1984656773" & "Halt"},
        {"Start", "Sta1984636400rt", "STOP", "Start" & vbCr & " x " & vbCr & " stop "}.Select(AddressOf LocalizationHelper.TranslateText))
    Finally
      ' Reset in Finally so that a failed assertion leaves no table behind for later tests.
      LocalizationHelper.Translations = Nothing
    End Try
  End Sub
End Class
