' Converts text to and from a form in which each byte of printable ASCII other than plus and
' equals stays as its character, and any other byte becomes a plus sign followed by two uppercase
' hex digits. Decode reverses Encode when given the same encoding.
Imports System.Text

Public Module XTextCodec

    Public Function Encode(ByVal sourceString As String, ByVal sourceEncoding As Encoding) As String
        Dim result As String = ""
        Dim sourceBytes As Byte() = sourceEncoding.GetBytes(sourceString)
        For Each sourceByte As Byte In sourceBytes
            ' Space (0x20) falls outside the range, so "a b" encodes as "a+20b".
            If (sourceByte >= &H21) AndAlso (sourceByte <= &H7E) AndAlso (sourceByte <> &H2B) AndAlso (sourceByte <> &H3D) Then
                result &= Chr(sourceByte)
            Else
                result &= String.Format("+{0:X2}", sourceByte)
            End If
        Next
        Return result
    End Function

    Public Function Decode(ByVal xString As String, ByVal resultEncoding As Encoding) As String
        Dim resultBytes As New List(Of Byte)
        Dim xChars As Char() = xString.ToCharArray
        For Index As Integer = 0 To xChars.Length - 1
            If xChars(Index) <> "+"c Then
                resultBytes.Add(System.Convert.ToByte(xChars(Index)))
            Else
                Dim HexString As String = xChars(Index + 1) & xChars(Index + 2)
                resultBytes.Add(System.Convert.ToByte(HexString, 16))
                ' Skips the two hex digits; the loop's own step then reaches the next character.
                Index += 2
            End If
        Next
        Return resultEncoding.GetString(resultBytes.ToArray)
    End Function

End Module
