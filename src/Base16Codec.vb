''' <summary>
''' Converts bytes to uppercase hexadecimal text and back, two characters per byte, high nibble
''' first. Encoding joins per-byte pairs, and decoding maps each character to its alphabet index,
''' then packs index pairs into bytes.
''' </summary>
Public Module Base16Codec

    Dim _Base16Alphabet() As Char = "0123456789ABCDEF".ToCharArray()

#Region "Private iternal functions:"
    Private Function _Encode1ByteTo2chars(ByVal B As Byte) As String
        ' A Byte shift left drops overflow, so (B << 4) >> 4 keeps the low nibble: &HA7 gives "A"
        ' then "7".
        Return _Base16Alphabet(B >> &H4) & _Base16Alphabet((B << &H4) >> &H4)
    End Function

    Private Function _Decode2B16Bytes(ByVal b0 As Byte, ByVal b1 As Byte) As Byte
        Return ((b0 << &H4) Or b1)
    End Function
#End Region

    Public Function IsValid(ByVal b16String As String) As Boolean
        For Each C As Char In b16String.ToCharArray
            ' The lookup is case-sensitive, so lowercase fails. Length is not checked, and an
            ' empty string passes.
            If _Base16Alphabet.Contains(C) = False Then
                Return False
            End If
        Next
        Return True
    End Function

#Region "Base16 encode:"
    Public Function Encode(ByVal sourceBytes As Byte()) As String
        If sourceBytes IsNot Nothing AndAlso sourceBytes.Count > 0 Then
            Dim result As String = ""
            For I As Integer = 0 To sourceBytes.Count - 1
                result &= _Encode1ByteTo2chars(sourceBytes(I))
            Next
            Return result
        Else
            ' Nothing or empty input gives Nothing, not an empty string.
            Return Nothing
        End If
    End Function

    Public Function Encode(ByVal sourceString As String, ByVal sourceEncoding As System.Text.Encoding) As String
        Return Encode(sourceEncoding.GetBytes(sourceString))
    End Function
#End Region

#Region "Base16 decode:"
    Public Function Decode(ByVal b16String As String) As Byte()
        ' Any character outside the alphabet, lowercase included, gives IndexOf -1, which CByte
        ' rejects with an OverflowException.
        Dim B16Bytes As Byte() = b16String.ToCharArray.Select(Function(C) _
                                                                  CByte(System.Array.IndexOf(_Base16Alphabet, C))).ToArray
        Dim resultBytes As New List(Of Byte)
        ' Integer division drops an odd last character, so "ABC" decodes to the single byte &HAB.
        For J As Integer = 0 To B16Bytes.Count \ 2 - 1
            resultBytes.Add(_Decode2B16Bytes(B16Bytes(2 * J + &H0), B16Bytes(2 * J + &H1)))
        Next
        Return resultBytes.ToArray
    End Function

    Public Function Decode(ByVal b16String As String, ByVal resultEncoding As Text.Encoding) As String
        Return resultEncoding.GetString(Decode(b16String))
    End Function
#End Region

End Module
