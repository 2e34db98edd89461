''' <summary>
''' Translates the visible text of a Windows Forms form and everything it contains through a shared
''' ResourceManager chosen by the current language. ApplyLanguage loads the resource set and calls
''' TranslateControl. TranslateControl walks the control tree and sends captions to TranslateText,
''' tool strip entries to TranslateToolStripItems, and each control to TranslateItem. TranslateText
''' first tries the fixed sentence shapes in TranslatePatternText, then whole-string lookups, then
''' line-by-line lookups. Every translator reads the shared Translations field and returns unchanged
''' while it is Nothing. LongestCommonSubstring is a standalone helper that uses none of this state.
''' </summary>
Public NotInheritable Class LocalizationHelper
    ''' <summary>
    ''' Only German, Turkish and Italian make ApplyLanguage load resources. English matches no case,
    ''' so Translations keeps whatever it last held.
    ''' </summary>
    Public Shared CurrentLanguage As UiLanguage = UiLanguage.English
    ''' <summary>
    ''' This is shared by all translators. Comparisons such as GetString(x) &lt;&gt; String.Empty
    ''' treat a missing key (Nothing) as equal to empty in Visual Basic, so such a key counts as
    ''' untranslated.
    ''' </summary>
    Public Shared Translations As Resources.ResourceManager = Nothing

    ''' <summary>
    ''' Each element is cast to ToolStripItem. Split-button drop-downs are translated, and their
    ''' menu items that have sub-items are recursed into. Drop-down buttons are translated only one
    ''' level deep.
    ''' </summary>
    Private Shared Sub TranslateToolStripItems(ByVal items As Object)

        If Translations Is Nothing Then Return
        For Each item As ToolStripItem In CType(items, System.Collections.IEnumerable)
            TranslateItem(item)
            If TypeOf item Is ToolStripSplitButton Then
                For Each subItem As Object In CType(item, ToolStripSplitButton).DropDownItems
                    TranslateItem(subItem)
                    If TypeOf subItem Is ToolStripMenuItem AndAlso CType(subItem, ToolStripMenuItem).DropDownItems.Count > 0 Then
                        TranslateToolStripItems(CType(subItem, ToolStripMenuItem).DropDownItems)
                    End If
                Next
            End If
            If TypeOf item Is ToolStripDropDownButton Then
                For Each subItem As Object In CType(item, ToolStripDropDownButton).DropDownItems
                    TranslateItem(subItem)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads and writes properties by name through late-bound CallByName, so this works on any
    ''' object that exposes those property names. If no direct lookup succeeds, it tries again after
    ''' stripping one leading character from another property, and finally translates line by line.
    ''' Any exception is logged with the item's ToString and swallowed.
    ''' </summary>
    Private Shared Sub TranslateItem(ByVal item As Object)
        If Translations Is Nothing Then Return

        Try
            If Translations.GetString(CStr(CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get))) <> String.Empty Then
                CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Let, Translations.GetString(CStr(CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get))))
            ElseIf Translations.GetString(CStr(CallByName(CallByName(item, ResourceDecoder.GetString(1984637719), CallType.Get), ResourceDecoder.GetString(1984637706), CallType.Get))) <> String.Empty Then
                CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Let, Translations.GetString(CStr(CallByName(CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get), ResourceDecoder.GetString(1984637706), CallType.Get))))
            Else
                ' When that property's count is above zero and its element 0 equals a decoded
                ' string, the property is replaced by its rightmost count-1 characters, which
                ' drops the first character.
                If CallByName(CallByName(item, ResourceDecoder.GetString(1984637719), CallType.Get), ResourceDecoder.GetString(1984637816), CallType.Get) > 0 AndAlso CallByName(item, ResourceDecoder.GetString(1984637719), CallType.Get, 0) = ResourceDecoder.GetString(1984658872) Then CallByName(item, ResourceDecoder.GetString(1984637719), CallType.Let, Right(CStr(CallByName(item, ResourceDecoder.GetString(1984637719), CallType.Get)), CInt(CallByName(CallByName(item, ResourceDecoder.GetString(1984637719), CallType.Get), ResourceDecoder.GetString(1984637816), CallType.Get) - 1)))

                If Translations.GetString(CStr(CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get))) <> String.Empty Then
                    CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Let, Translations.GetString(CStr(CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get))))
                    Exit Sub
                End If

                ' The value is split on a decoded separator, and each trimmed line that has a
                ' translation is replaced. The lines are then rejoined with the same separator,
                ' and only the last line is trimmed.
                Dim lines() As String = CType(CallByName(CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get), ResourceDecoder.GetString(1984637805), CallType.Get, ResourceDecoder.GetString(1984656773)), String())
                For lineIndex As Integer = 0 To lines.Length - 1
                    If Translations.GetString(lines(lineIndex).Trim) <> String.Empty Then lines(lineIndex) = Translations.GetString(lines(lineIndex).Trim)
                Next
                CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Let, String.Empty)

                For lineIndex As Integer = 0 To lines.Length - 2
                    CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Let, CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get) & (lines(lineIndex) & ResourceDecoder.GetString(1984656773)))
                Next
                CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Let, CallByName(item, ResourceDecoder.GetString(1984637724), CallType.Get) & lines(lines.Length - 1).Trim)
            End If
        Catch ex As Exception
            ErrorLogger.Log(ResourceDecoder.GetString(1984637793), item.ToString, ex.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites text in place and returns True only when one of two fixed shapes is recognised. Any
    ''' other result, including an exception from an out-of-range Substring, restores the original
    ''' text and returns False.
    ''' </summary>
    Private Shared Function TranslatePatternText(ByRef text As String) As Boolean
        If Translations Is Nothing Then Return False
        Dim markerIndex As Integer
        Dim originalText As String = text

        Try
            If text.ToLower.Contains(ResourceDecoder.GetString(1984637631)) Then
                ' The inner text starts 5 characters past the first marker and stops one character
                ' before the second marker. For example, a marker at 0 and an end marker at 20
                ' give characters 5 through 18.
                Dim startIndex As Integer = text.IndexOf(ResourceDecoder.GetString(1984637591)) + 5
                Dim endIndex As Integer = text.IndexOf(ResourceDecoder.GetString(1984637578))

                Dim innerText As String = text.Substring(startIndex, endIndex - startIndex - 1)
                text = Translations.GetString(ResourceDecoder.GetString(1984637688)) & ResourceDecoder.GetString(1984652899) & Translations.GetString(ResourceDecoder.GetString(1984637649)) & ResourceDecoder.GetString(1984652899) & innerText & ResourceDecoder.GetString(1984652899) & Translations.GetString(ResourceDecoder.GetString(1984637486))
                Return True
            Else
                ' The second shape needs at least 14 characters and must end with one of two
                ' suffixes of 4 or 5 characters.
                If text.Length < 14 Then Return False

                If Right(text, 4) = ResourceDecoder.GetString(1984637456) Or Right(text, 5) = ResourceDecoder.GetString(1984637451) Then
                    If text.Contains(ResourceDecoder.GetString(1984637567)) = False Then Return False

                    markerIndex = text.IndexOf(ResourceDecoder.GetString(1984637567))
                    Dim headText As String = text.Substring(0, markerIndex)
                    ' The tail runs from 4 characters after the marker up to the 4-character
                    ' suffix. The head is everything before the marker.
                    Dim tailText As String = text.Substring(markerIndex + 4, text.IndexOf(ResourceDecoder.GetString(1984637456)) - markerIndex - 4)

                    text = headText & ResourceDecoder.GetString(1984652899) & Translations.GetString(ResourceDecoder.GetString(1984637554)) & ResourceDecoder.GetString(1984652899) & tailText & Translations.GetString(ResourceDecoder.GetString(1984637547))
                    Return True
                End If

                text = originalText
                Return False
            End If

        Catch ex As Exception
            text = originalText
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nested containers are translated before the child itself. An exception in the type-specific
    ''' part is logged per child, and the loop moves on to the remaining children.
    ''' </summary>
    Public Shared Sub TranslateControl(ByVal parent As Control)
        Dim child As Control
        If Translations Is Nothing Then Return

        parent.Text = TranslateText(parent.Text)

        For Each child In parent.Controls
            If child.Controls.Count > 0 Then TranslateControl(child)

            If TypeOf child Is ToolStrip Then TranslateToolStripItems(CType(child, ToolStrip).Items)

            TranslateItem(child)

            Try
                If TypeOf child Is ListView Then
                    Dim listViewControl As ListView = child

                    For Each column As ColumnHeader In listViewControl.Columns
                        If Translations.GetString(column.Text) <> String.Empty Then column.Text = Translations.GetString(column.Text)
                    Next

                    For groupIndex As Integer = 0 To listViewControl.Groups.Count - 1
                        listViewControl.Groups(groupIndex).Header = TranslateText(listViewControl.Groups(groupIndex).Header)
                    Next
                ElseIf TypeOf child Is ComboBox Then
                    Dim comboBoxControl As ComboBox = child
                    ' Items are copied out, cleared and re-added as translated strings. Non-string
                    ' items therefore become their string conversion, and clearing resets any
                    ' current selection.
                    Dim comboItems() As Object = New Object(comboBoxControl.Items.Count - 1) {}
                    comboBoxControl.Items.CopyTo(comboItems, 0)
                    comboBoxControl.Items.Clear()
                    For itemIndex As Integer = 0 To comboItems.Length - 1
                        comboBoxControl.Items.Add(TranslateText(comboItems(itemIndex)))
                    Next
                ElseIf TypeOf child Is DataGridView Then
                    Dim gridView As DataGridView = child

                    For Each gridColumn As DataGridViewColumn In gridView.Columns
                        If Translations.GetString(gridColumn.HeaderText) <> String.Empty Then gridColumn.HeaderText = Translations.GetString(gridColumn.HeaderText)
                    Next
                End If
            Catch ex As Exception
                ErrorLogger.Log(ResourceDecoder.GetString(1984637793), child.ToString, ex.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each call builds a new ResourceManager from the executing assembly. Select Case True picks
    ''' the first matching language.
    ''' </summary>
    Public Shared Sub ApplyLanguage(ByVal targetForm As Form)
        Select Case True
            Case CurrentLanguage = UiLanguage.German
                Translations = New Resources.ResourceManager(ResourceDecoder.GetString(1984637529), Reflection.Assembly.GetExecutingAssembly)
                TranslateControl(targetForm)
            Case CurrentLanguage = UiLanguage.Turkish
                Translations = New Resources.ResourceManager(ResourceDecoder.GetString(1984636340), Reflection.Assembly.GetExecutingAssembly)
                TranslateControl(targetForm)
            Case CurrentLanguage = UiLanguage.Italian
                Translations = New Resources.ResourceManager(ResourceDecoder.GetString(1984636310), Reflection.Assembly.GetExecutingAssembly)
                TranslateControl(targetForm)
        End Select
    End Sub

    ''' <summary>
    ''' Uses dynamic programming over a table of size first.Length by second.Length. lengths(i,j)
    ''' holds the length of the common run ending at first(i) and second(j). Only a strictly longer
    ''' run replaces the best, so ties keep the earliest one found.
    ''' </summary>
    Public Shared Function LongestCommonSubstring(ByVal first As String, ByVal second As String, ByRef result As String) As Integer
        result = String.Empty
        ' If either string is null or empty, the result is empty and the function returns 0.
        If String.IsNullOrEmpty(first) OrElse String.IsNullOrEmpty(second) Then Return 0
        Dim lengths(first.Length - 1, second.Length - 1) As Integer

        Dim maxLength As Integer = 0
        Dim lastStart As Integer = 0
        Dim builder As New System.Text.StringBuilder
        For firstIndex As Integer = 0 To first.Length - 1
            For secondIndex As Integer = 0 To second.Length - 1
                If first(firstIndex) <> second(secondIndex) Then
                    lengths(firstIndex, secondIndex) = 0
                Else
                    If firstIndex = 0 OrElse secondIndex = 0 Then
                        lengths(firstIndex, secondIndex) = 1
                    Else
                        lengths(firstIndex, secondIndex) = 1 + lengths(firstIndex - 1, secondIndex - 1)
                    End If
                    If lengths(firstIndex, secondIndex) > maxLength Then
                        maxLength = lengths(firstIndex, secondIndex)
                        Dim startIndex As Integer = firstIndex - lengths(firstIndex, secondIndex) + 1
                        ' When the new best run starts where the previous best did, the run has
                        ' grown by exactly one character, so only that character is appended.
                        ' Otherwise the builder is refilled from first. For example, with "abcd"
                        ' and "xbcy", cell (1,1) rebuilds "b", and cell (2,2), with length 2 and
                        ' start 1, appends "c", giving "bc" and a return of 2.
                        If lastStart = startIndex Then
                            builder.Append(first(firstIndex))
                        Else
                            lastStart = startIndex
                            builder.Length = 0
                            builder.Append(first, lastStart, firstIndex + 1 - lastStart)
                        End If
                    End If
                End If
            Next
        Next
        result = builder.ToString
        Return maxLength
    End Function

    ''' <summary>
    ''' Lookups run in order: the pattern shapes, the exact text, the text with a decoded substring
    ''' removed, and the lowercased text. The first non-empty translation wins.
    ''' </summary>
    Public Shared Function TranslateText(ByVal text As String) As String
        If Translations Is Nothing Then Return text
        If TranslatePatternText(text) Then Return text

        Dim translated As String = Translations.GetString(text)
        If String.IsNullOrEmpty(translated) Then translated = Translations.GetString(text.Replace(ResourceDecoder.GetString(1984636400), String.Empty))
        If String.IsNullOrEmpty(translated) Then translated = Translations.GetString(text.ToLower)
        If translated <> String.Empty Then
            Return translated
        Else

            ' Splits only on carriage return, so any line feed stays at the start of the following
            ' piece. Lines with no translation keep their original, untrimmed text.
            Dim lines() As String = text.Split(New Char() {Chr(13)})
            For lineIndex As Integer = 0 To lines.Length - 1
                If Translations.GetString(lines(lineIndex).Trim) <> String.Empty Then lines(lineIndex) = Translations.GetString(lines(lineIndex).Trim)
            Next
            text = String.Empty
            For i As Integer = 0 To lines.Length - 2
                text &= lines(i) & ResourceDecoder.GetString(1984656773)
            Next
            ' Only the last line is trimmed. The other lines are rejoined with a decoded
            ' separator, and the result is returned even when no line was translated.
            text &= lines(lines.Length - 1).Trim
            Return text
        End If
    End Function

End Class
