''' <summary>
''' Converts a string of two-character groups into text. Each group, prefixed with a decoded string,
''' becomes one byte, and the bytes become characters, optionally with each neighbouring pair
''' swapped.
''' </summary>
Module HexStringDecoder
    Friend Function DecodeHexString(ByVal hexText As String, ByVal swapPairs As Boolean) As String
        ErrorLogger.Log(ResourceDecoder.GetString(1984637053), hexText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        If hexText.Length < 2 Then Return String.Empty

        ' There is one byte for every two characters, and an odd trailing character is ignored.
        ' For example, a length of 7 gives 3 bytes.
        Dim bytes(hexText.Length \ 2 - 1) As Byte
        For index As Integer = LBound(bytes) To UBound(bytes)
            Dim hexPair As String = ResourceDecoder.GetString(1984641535) & Left(hexText, 2)
            hexText = hexText.Remove(0, 2)
            Try
                bytes(index) = CType(hexPair, Byte)
            Catch ex As Exception
                Return hexText.Trim
            End Try

            ' A failed conversion or a control byte below 32 stops decoding and returns the
            ' unconsumed remainder of the input, trimmed.
            If bytes(index) < 32 Then Return hexText.Trim
        Next

        Dim decoded As String = String.Empty
        If swapPairs Then
            ' The swapped order emits byte 1 then 0, then 3 then 2. With an odd byte count the
            ' last byte is never emitted.
            For position As Integer = 1 To UBound(bytes) Step 2
                decoded &= ChrW(bytes(position))
                decoded &= ChrW(bytes(position - 1))
            Next
        Else
            For position As Integer = LBound(bytes) To UBound(bytes)
                decoded &= ChrW(bytes(position))
            Next
        End If
        decoded = System.Text.RegularExpressions.Regex.Replace(decoded, ResourceDecoder.GetString(1984637043), String.Empty)

        Return decoded.Trim
    End Function


End Module
