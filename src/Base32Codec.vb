''' <summary>
''' Every method here uses only its arguments and the alphabet table, and the table is only ever
''' read.
''' </summary>
Public Module Base32Codec
    '标准base32地址表
    Dim _Base32Alphabet() As Char = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567".ToCharArray

#Region "Private intrenal functions:"
    '每5个字节转成8个字符组成的字符串（共40bit，每个字符5个bit）
    ''' <summary>
    ''' Splits 40 bits into eight 5-bit alphabet indexes, high bits first. A Byte shift left drops
    ''' bits leaving the byte, so (b0 &lt;&lt; 5) &gt;&gt; 3 puts the low three bits of b0 at the
    ''' top of the second index.
    ''' </summary>
    Private Function _Encode5BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As String
        ' Shifts on a Byte stay Byte and drop bits pushed past bit 7. So "b0 << 5 >> 3" moves the
        ' low 3 bits of b0 to index bits 4-2: b0 = &HB5 gives &HA0, then 20. Then b1 >> 6 fills
        ' bits 1-0.
        Dim R As String() = {_Base32Alphabet(b0 >> &H3),
                             _Base32Alphabet(((b0 << &H5) >> &H3) Or (b1 >> &H6)),
                             _Base32Alphabet((b1 << &H2) >> &H3),
                             _Base32Alphabet(((b1 << &H7) >> &H3) Or (b2 >> &H4)),
                             _Base32Alphabet(((b2 << &H4) >> &H3) Or (b3 >> &H7)),
                             _Base32Alphabet((b3 << &H1) >> &H3),
                             _Base32Alphabet(((b3 << &H6) >> &H3) Or (b4 >> &H5)),
                             _Base32Alphabet((b4 << &H3) >> &H3)}
        Return String.Concat(R)
    End Function

    '4个字节转成8字符组成的字符串，不足8字符用“=”补全（7个字符，共35个bit，因此在最后补1个=）
    ''' <summary>
    ''' Four bytes are 32 bits, or seven characters. The seventh holds the last two bits of b3
    ''' followed by three zero bits, and one "=" fills the group to eight.
    ''' </summary>
    Private Function _Encode4BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte) As String
        Dim R As String() = {_Base32Alphabet(b0 >> &H3),
                             _Base32Alphabet(((b0 << &H5) >> &H3) Or (b1 >> &H6)),
                             _Base32Alphabet((b1 << &H2) >> &H3),
                             _Base32Alphabet(((b1 << &H7) >> &H3) Or (b2 >> &H4)),
                             _Base32Alphabet(((b2 << &H4) >> &H3) Or (b3 >> &H7)),
                             _Base32Alphabet((b3 << &H1) >> &H3),
                             _Base32Alphabet((b3 << &H6) >> &H3), "="}
        Return String.Concat(R)
    End Function

    '3个字节转成8字符组成的字符串，不足8字符用“=”补全（5个字符，共25个bit，因此在最后补3个=）
    ''' <summary>
    ''' Three bytes are 24 bits: five characters, the fifth ending in one zero bit, then "===".
    ''' </summary>
    Private Function _Encode3BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte) As String
        Dim R As String() = {_Base32Alphabet(b0 >> &H3),
                             _Base32Alphabet(((b0 << &H5) >> &H3) Or (b1 >> &H6)),
                             _Base32Alphabet((b1 << &H2) >> &H3),
                             _Base32Alphabet(((b1 << &H7) >> &H3) Or (b2 >> &H4)),
                             _Base32Alphabet((b2 << &H4) >> &H3),
                             "==="}
        Return String.Concat(R)
    End Function

    '2个字节转成8字符组成的字符串，不足8字符用“=”补全（4个字符，共20个bit，因此在最后补4个=）
    ''' <summary>
    ''' Two bytes are 16 bits: four characters, the fourth ending in four zero bits, then "====".
    ''' </summary>
    Private Function _Encode2BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte) As String
        Dim R As String() = {_Base32Alphabet(b0 >> &H3),
                             _Base32Alphabet(((b0 << &H5) >> &H3) Or (b1 >> &H6)),
                             _Base32Alphabet((b1 << &H2) >> &H3),
                             _Base32Alphabet((b1 << &H7) >> &H3),
                             "===="}
        Return String.Concat(R)
    End Function

    '1个字节转成8字符组成的字符串，不足8字符用“=”补全（2个字符，共10个bit，因此在最后补6个=）
    ''' <summary>
    ''' One byte gives two characters, the second ending in two zero bits, then six "=".
    ''' </summary>
    Private Function _Encode1BytesTo8Chars(ByVal b0 As Byte) As String
        ' One byte fills two characters. &HFF gives indices 31 and 28, which is "74======".
        Return _Base32Alphabet(b0 >> &H3) & _Base32Alphabet((b0 << &H5) >> &H3) & "======"
    End Function

    '以8个字符的索引值为一组进行解码，每个5bit，共40bit，打包成5个字节
    ''' <summary>
    ''' Each argument must be a 5-bit index from 0 to 31. A Byte shift left drops overflow, so b1
    ''' &lt;&lt; 6 keeps only its low two bits.
    ''' </summary>
    Private Function _Decode8B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByVal b5 As Byte, ByVal b6 As Byte, ByVal b7 As Byte) As Byte()
        Dim R(4) As Byte
        R(0) = (b0 << 3) Or (b1 >> 2)
        R(1) = (b1 << 6) Or (b2 << 1) Or (b3 >> 4)
        R(2) = (b3 << 4) Or (b4 >> 1)
        R(3) = (b4 << 7) Or (b5 << 2) Or (b6 >> 3)
        R(4) = (b6 << 5) Or b7
        Return R
    End Function

    '剩余7个字符，打包成4个字节
    ''' <summary>
    ''' Seven characters carry 35 bits; the low three bits of b6 are padding and are not used.
    ''' </summary>
    Private Function _Decode7B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByVal b5 As Byte, ByVal b6 As Byte) As Byte()
        Dim R(3) As Byte
        R(0) = (b0 << 3) Or (b1 >> 2)
        R(1) = (b1 << 6) Or (b2 << 1) Or (b3 >> 4)
        R(2) = (b3 << 4) Or (b4 >> 1)
        R(3) = (b4 << 7) Or (b5 << 2) Or (b6 >> 3)
        Return R
    End Function

    '剩余5个字符，打包成3个字节
    ''' <summary>
    ''' Five characters carry 25 bits; the low bit of b4 is padding.
    ''' </summary>
    Private Function _Decode5B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As Byte()
        Dim R(2) As Byte
        R(0) = (b0 << 3) Or (b1 >> 2)
        R(1) = (b1 << 6) Or (b2 << 1) Or (b3 >> 4)
        R(2) = (b3 << 4) Or (b4 >> 1)
        Return R
    End Function

    '剩余4个字符，打包成2个字节
    ''' <summary>
    ''' Four characters carry 20 bits; the low four bits of b3 are padding.
    ''' </summary>
    Private Function _Decode4B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte) As Byte()
        Dim R(1) As Byte
        R(0) = (b0 << 3) Or (b1 >> 2)
        R(1) = (b1 << 6) Or (b2 << 1) Or (b3 >> 4)
        Return R
    End Function

    '剩余2个字符，打包成1个字节
    ''' <summary>
    ''' Two characters carry 10 bits; the low two bits of b1 are padding.
    ''' </summary>
    Private Function _Decode2B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte) As Byte
        Return ((b0 << 3) Or (b1 >> 2))
    End Function
#End Region

    '说明：此方法验证的是base32编码后的字符串是否合法，不能用于判断原字符串是否合法
    '1、只包含base32地址表中的字符，2、补全“=”号最多6个，3、如果有等号，那么一定在尾部
    Public Function IsValid(ByVal b32String As String) As Boolean
        '1、检测等号的位置，只有0-6个等号
        ' "=" may only appear in the last six positions, the most a one-byte group needs. An "="
        ' there that has other characters after it survives TrimEnd and then fails the alphabet
        ' check.
        Dim padIndex As Integer = b32String.IndexOf("=")
        If padIndex >= 0 AndAlso padIndex < b32String.Length - 6 Then Return False
        '2、验证字符是否都在base32编码表中
        ' Lowercase letters and the digits 0, 1, 8 and 9 are rejected.
        ' The lookup is case-sensitive, so lowercase letters fail. An empty string passes.
        For Each Ch As Char In b32String.TrimEnd("="c).ToCharArray
            If _Base32Alphabet.Contains(Ch) = False Then
                Return False
            End If
        Next
        Return True
    End Function

#Region "Base32 encode:"
    '编码，返回base32编码的字符串
    Public Function Encode(ByVal sourceBytes As Byte()) As String
        ' Empty or missing input returns Nothing.
        If sourceBytes IsNot Nothing AndAlso sourceBytes.Count > 0 Then
            Dim result As String = ""
            Dim srcLen As Integer = sourceBytes.Count '原字节数组长度
            ' A leftover of 1 to 4 bytes becomes one final padded group of eight characters. For
            ' example, 12 bytes give two full groups plus one group for the last 2 bytes, 24
            ' characters.
            Dim additionalBytesCount As Integer = srcLen Mod 5 '字节数组不是5的倍数，最后剩余字节数
            ' The numerator is a whole multiple of 5, so the Double from "/" is exact and
            ' converting it to Integer does not round.
            Dim parts As Integer = ((srcLen - additionalBytesCount) / 5) '字节数组中5字节的完整组合数量
            For I As Integer = 0 To parts - 1 '每5个字节一组
                result &= _Encode5BytesTo8Chars(sourceBytes(5 * I + 0),
                                                sourceBytes(5 * I + 1),
                                                sourceBytes(5 * I + 2),
                                                sourceBytes(5 * I + 3),
                                                sourceBytes(5 * I + 4))
            Next
            ' The tail starts right after the full groups, so counting back from srcLen lines up
            ' with it. 12 bytes give 2 groups and a tail at indexes 10 and 11: 24 characters
            ' ending in "====".
            If additionalBytesCount = 4 Then '剩余1~4个字节，补充“=”号
                result &= _Encode4BytesTo8Chars(sourceBytes(srcLen - 4), sourceBytes(srcLen - 3), sourceBytes(srcLen - 2), sourceBytes(srcLen - 1))
            ElseIf additionalBytesCount = 3 Then
                result &= _Encode3BytesTo8Chars(sourceBytes(srcLen - 3), sourceBytes(srcLen - 2), sourceBytes(srcLen - 1))
            ElseIf additionalBytesCount = 2 Then
                result &= _Encode2BytesTo8Chars(sourceBytes(srcLen - 2), sourceBytes(srcLen - 1))
            ElseIf additionalBytesCount = 1 Then
                result &= _Encode1BytesTo8Chars(sourceBytes(srcLen - 1))
            End If
            Return result
        Else
            Return Nothing
        End If
    End Function

    '编码，返回base32编码的字符串，需要输入编码格式,可用UTF8,Unicode,ASCII编码
    Public Function Encode(ByVal sourceString As String, ByVal sourceEncoding As System.Text.Encoding) As String
        ' An empty string gives an empty array, which makes the result Nothing.
        Return Encode(sourceEncoding.GetBytes(sourceString))
    End Function
#End Region

#Region "Base32 decode:"
    '解码，返回base32解码的字节数组
    Public Function Decode(ByVal b32String As String) As Byte()
        ' All trailing "=" are removed whatever their count, so padded and unpadded input decode
        ' alike. Nothing fails here.
        ' Padding is removed before mapping. Any other character outside the alphabet gives
        ' IndexOf -1, which CByte rejects with an OverflowException.
        Dim input As String = b32String.TrimEnd("=")
        Dim B32Bytes As Byte() = input.ToCharArray.Select(Function(C) _
                                                                    CByte(System.Array.IndexOf(_Base32Alphabet, C))).ToArray
        Dim srcLen As Integer = B32Bytes.Count '字符数
        ' Only leftovers of 7, 5, 4 or 2 characters, the lengths a padded group leaves, add bytes;
        ' a leftover of 1, 3 or 6 adds none. For example, 13 characters give 5 bytes from the full
        ' group plus 3 from the last five, 8 bytes.
        Dim additionalBytesCount As Integer = srcLen Mod 8 '字符数不是8的倍数，最后剩余字符数

        ' The numerator is a whole multiple of 8, so the division is exact.
        Dim parts As Integer = ((srcLen - additionalBytesCount) / 8) '8个字符的完整组合数量
        Dim resultBytes As New List(Of Byte)
        For J As Integer = 0 To parts - 1 '每8个字符一组
            resultBytes.AddRange(_Decode8B32Bytes(B32Bytes(8 * J + &H0), B32Bytes(8 * J + &H1), B32Bytes(8 * J + &H2), B32Bytes(8 * J + &H3),
                                                  B32Bytes(8 * J + &H4), B32Bytes(8 * J + &H5), B32Bytes(8 * J + &H6), B32Bytes(8 * J + &H7)))
        Next

        If additionalBytesCount = 7 Then '剩余7、5、4或2个字符
            resultBytes.AddRange(_Decode7B32Bytes(B32Bytes(srcLen - 7), B32Bytes(srcLen - 6), B32Bytes(srcLen - 5),
                                                  B32Bytes(srcLen - 4), B32Bytes(srcLen - 3), B32Bytes(srcLen - 2),
                                                  B32Bytes(srcLen - 1)))
        ElseIf additionalBytesCount = 5 Then
            resultBytes.AddRange(_Decode5B32Bytes(B32Bytes(srcLen - 5), B32Bytes(srcLen - 4), B32Bytes(srcLen - 3),
                                                  B32Bytes(srcLen - 2), B32Bytes(srcLen - 1)))
        ElseIf additionalBytesCount = 4 Then
            resultBytes.AddRange(_Decode4B32Bytes(B32Bytes(srcLen - 4), B32Bytes(srcLen - 3),
                                                  B32Bytes(srcLen - 2), B32Bytes(srcLen - 1)))
        ElseIf additionalBytesCount = 2 Then
            resultBytes.Add(_Decode2B32Bytes(B32Bytes(srcLen - 2), B32Bytes(srcLen - 1)))
        End If
        Return resultBytes.ToArray
    End Function

    '解码，返回base32解码的字符串，需要输出编码格式,可用UTF8,Unicode,ASCII编码
    Public Function Decode(ByVal b32String As String, ByVal resultEncoding As Text.Encoding) As String
        Return resultEncoding.GetString(Decode(b32String))
    End Function
#End Region

End Module
