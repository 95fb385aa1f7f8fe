''' <summary>
''' Converts between bytes and base32-hex text, in which each character carries 5 bits and the table
''' runs '0'-'9' then 'A'-'V'. Encode packs each 5-byte group into 8 characters. A leftover tail of
''' 1 to 4 bytes goes to a shorter helper that pads with '=' up to 8 characters. Decode strips
''' trailing '=', maps each character to its table index, and rebuilds bytes from 8-index groups
''' plus a 7-, 5-, 4- or 2-index tail. IsValid checks only where the padding sits and which
''' characters are used; the string overloads wrap the byte versions with a caller-chosen Encoding.
''' </summary>
Public Module Base32HexCodec
    '标准base32-hex地址表
    Private _Base32HexAlphabet As Char() = "0123456789ABCDEFGHIJKLMNOPQRSTUV".ToCharArray()

    '每5个字节转成8个字符组成的字符串（共40bit，每个字符5个bit）
    Private Function _Encode5BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As String
        ' Shifts on a Byte stay Byte, so bits pushed past bit 7 are discarded. For example, x << 5
        ' >> 3 keeps x's low 3 bits and moves them to bits 4 to 2, ready to be Or'ed with the next
        ' byte's top 2 bits. Every index therefore falls in 0 to 31, and the 40 input bits split
        ' into eight 5-bit indexes.
        Return _Base32HexAlphabet(b0 >> 3) &
               _Base32HexAlphabet(b0 << 5 >> 3 Or b1 >> 6) &
               _Base32HexAlphabet(b1 << 2 >> 3) &
               _Base32HexAlphabet(b1 << 7 >> 3 Or b2 >> 4) &
               _Base32HexAlphabet(b2 << 4 >> 3 Or b3 >> 7) &
               _Base32HexAlphabet(b3 << 1 >> 3) &
               _Base32HexAlphabet(b3 << 6 >> 3 Or b4 >> 5) &
               _Base32HexAlphabet(b4 << 3 >> 3)
    End Function

    '4个字节转成8字符组成的字符串，不足8字符用“=”补全（7个字符，共35个bit，因此在最后补1个=）
    Private Function _Encode4BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte) As String
        ' The first 32 bits are packed as in the 5-byte case. The seventh index holds b3's low 2
        ' bits at bits 4 and 3 with zeros below, so 4 bytes fill 7 characters and one '='
        ' completes the group.
        Return _Base32HexAlphabet(b0 >> 3) &
               _Base32HexAlphabet(b0 << 5 >> 3 Or b1 >> 6) &
               _Base32HexAlphabet(b1 << 2 >> 3) &
               _Base32HexAlphabet(b1 << 7 >> 3 Or b2 >> 4) &
               _Base32HexAlphabet(b2 << 4 >> 3 Or b3 >> 7) &
               _Base32HexAlphabet(b3 << 1 >> 3) &
               _Base32HexAlphabet(b3 << 6 >> 3) &
               "="
    End Function

    '3个字节转成8字符组成的字符串，不足8字符用“=”补全（5个字符，共25个bit，因此在最后补3个=）
    Private Function _Encode3BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte) As String
        ' The fifth index is b2's low 4 bits over a zero bit, since 24 bits need 25 bits of
        ' characters; three '=' pad the group.
        Return _Base32HexAlphabet(b0 >> 3) &
               _Base32HexAlphabet(b0 << 5 >> 3 Or b1 >> 6) &
               _Base32HexAlphabet(b1 << 2 >> 3) &
               _Base32HexAlphabet(b1 << 7 >> 3 Or b2 >> 4) &
               _Base32HexAlphabet(b2 << 4 >> 3) &
               "==="
    End Function

    '2个字节转成8字符组成的字符串，不足8字符用“=”补全（4个字符，共20个bit，因此在最后补4个=）
    Private Function _Encode2BytesTo8Chars(ByVal b0 As Byte, ByVal b1 As Byte) As String
        ' The fourth index is b1's low bit moved to bit 4, and four '=' fill the group.
        Return _Base32HexAlphabet(b0 >> 3) & _Base32HexAlphabet(b0 << 5 >> 3 Or b1 >> 6) & _Base32HexAlphabet(b1 << 2 >> 3) & _Base32HexAlphabet(b1 << 7 >> 3) & "===="
    End Function

    '1个字节转成8字符组成的字符串，不足8字符用“=”补全（2个字符，共10个bit，因此在最后补6个=）
    Private Function _Encode1BytesTo8Chars(ByVal b0 As Byte) As String
        ' For example, 0xFF gives 31 ('V') and then (0xE0 >> 3) = 28 ('S'), so the result is
        ' "VS======".
        Return _Base32HexAlphabet(b0 >> 3) & _Base32HexAlphabet(b0 << 5 >> 3) & "======"
    End Function

    '以8个字符的索引值为一组进行解码，每个5bit，共40bit，打包成5个字节
    Private Function _Decode8B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByVal b5 As Byte, ByVal b6 As Byte, ByVal b7 As Byte) As Byte()
        ' The arguments are table indexes from 0 to 31, not characters. Each output byte gathers
        ' bits from two or three indexes, and that only works because Byte shifts drop the bits
        ' above bit 7.
        Dim _bytes = New Byte(4) {}

        _bytes(0) = b0 << 3 Or b1 >> 2
        _bytes(1) = b1 << 6 Or b2 << 1 Or b3 >> 4
        _bytes(2) = b3 << 4 Or b4 >> 1
        _bytes(3) = b4 << 7 Or b5 << 2 Or b6 >> 3
        _bytes(4) = b6 << 5 Or b7
        Return _bytes
    End Function

    '剩余7个字符，打包成4个字节
    Private Function _Decode7B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByVal b5 As Byte, ByVal b6 As Byte) As Byte()
        Dim _bytes = New Byte(3) {}

        _bytes(0) = b0 << 3 Or b1 >> 2
        _bytes(1) = b1 << 6 Or b2 << 1 Or b3 >> 4
        _bytes(2) = b3 << 4 Or b4 >> 1
        _bytes(3) = b4 << 7 Or b5 << 2 Or b6 >> 3
        Return _bytes
    End Function

    '剩余5个字符，打包成3个字节
    Private Function _Decode5B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As Byte()
        Dim _bytes = New Byte(2) {}

        _bytes(0) = b0 << 3 Or b1 >> 2
        _bytes(1) = b1 << 6 Or b2 << 1 Or b3 >> 4
        _bytes(2) = b3 << 4 Or b4 >> 1
        Return _bytes
    End Function

    '剩余4个字符，打包成2个字节
    Private Function _Decode4B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte) As Byte()
        Dim _bytes = New Byte(1) {}

        _bytes(0) = b0 << 3 Or b1 >> 2
        _bytes(1) = b1 << 6 Or b2 << 1 Or b3 >> 4
        Return _bytes
    End Function

    '剩余2个字符，打包成1个字节
    Private Function _Decode2B32Bytes(ByVal b0 As Byte, ByVal b1 As Byte) As Byte
        ' This returns a single Byte, so Decode adds it with Add rather than AddRange. For
        ' example, indexes 31 and 28 give 248 Or 7 = 0xFF.
        Return b0 << 3 Or b1 >> 2
    End Function

    '说明：此方法验证的是base32-hex编码后的字符串是否合法，不能用于判断原字符串是否合法
    '1、只包含base32-hex地址表中的字符，2、补全“=”号最多6个，3、如果有等号，那么一定在尾部
    Public Function IsValid(ByVal b32HexString As String) As Boolean
        '1、检测等号的位置，只有0-6个等号
        If b32HexString.IndexOf("=") >= 0 AndAlso b32HexString.IndexOf("=") < b32HexString.Length - 6 Then
            ' The first '=' must sit within the last 6 positions. "AB======" has it at index 2,
            ' which is not below 8 - 6 = 2, so it passes. An '=' followed by other characters is
            ' caught by the alphabet loop after TrimEnd. A Nothing string throws at IndexOf.
            Return False
        End If

        '2、验证字符是否都在base32-hex编码表中
        For Each _c As Char In b32HexString.TrimEnd("="c).ToCharArray()
            ' Lowercase letters and letters past 'V' fail here. Length is not checked, so an empty
            ' string returns True.
            If Not _Base32HexAlphabet.Contains(_c) Then
                Return False
            End If
        Next
        Return True

    End Function

    '编码，返回base32-hex编码的字符串
    Public Function Encode(ByVal sourceBytes As Byte()) As String

        ' Both Nothing and an empty array return Nothing, not an empty string.
        If Not sourceBytes Is Nothing AndAlso sourceBytes.Count > 0 Then
            Dim _result As String = ""
            Dim _length As Integer = sourceBytes.Count '原字节数组长度
            Dim _lastBytesCount As Integer = _length Mod 5 '字节数组不是5的倍数，最后剩余字节数
            ' The division is exact because the remainder was subtracted first. For example, 12
            ' bytes give 2 full groups and a 2-byte tail.
            Dim _fullCount As Integer = (_length - _lastBytesCount) / 5 '字节数组中5字节的完整组合数量
            For i = 0 To _fullCount - 1 '每5个字节一组
                _result &= _Encode5BytesTo8Chars(sourceBytes(5 * i + 0), sourceBytes(5 * i + 1), sourceBytes(5 * i + 2), sourceBytes(5 * i + 3), sourceBytes(5 * i + 4))
            Next
            ' The tail is read from the end of the array, so 12 bytes produce 16 + 8 = 24
            ' characters.
            If _lastBytesCount = 4 Then '剩余1~4个字节，补充“=”号
                _result &= _Encode4BytesTo8Chars(sourceBytes(_length - 4), sourceBytes(_length - 3), sourceBytes(_length - 2), sourceBytes(_length - 1))
            ElseIf _lastBytesCount = 3 Then
                _result &= _Encode3BytesTo8Chars(sourceBytes(_length - 3), sourceBytes(_length - 2), sourceBytes(_length - 1))
            ElseIf _lastBytesCount = 2 Then
                _result &= _Encode2BytesTo8Chars(sourceBytes(_length - 2), sourceBytes(_length - 1))
            ElseIf _lastBytesCount = 1 Then
                _result &= _Encode1BytesTo8Chars(sourceBytes(_length - 1))
            End If
            Return _result
        Else
            Return Nothing
        End If

    End Function

    '编码，返回base32-hex编码的字符串，需要输入编码格式,可用UTF8,Unicode,ASCII编码
    Public Function Encode(ByVal sourceString As String, ByVal sourceEncoding As System.Text.Encoding) As String
        Return Encode(sourceEncoding.GetBytes(sourceString))
    End Function

    '解码，返回base32-hex解码的字节数组
    Public Function Decode(ByVal b32HexString As String) As Byte()
        Dim input = b32HexString.TrimEnd(Char.Parse("="))
        ' A character outside the table gives IndexOf -1, which CByte rejects with an
        ' OverflowException; lowercase input fails this way.
        Dim _b32HexArray = input.ToCharArray.Select(Function(_c) CByte(Array.IndexOf(_Base32HexAlphabet, _c))).ToArray
        Dim _length As Integer = _b32HexArray.Count '字符数
        Dim _lastBytesCount As Integer = _length Mod 8 '字符数不是8的倍数，最后剩余字符数

        Dim _fullCount As Integer = (_length - _lastBytesCount) / 8 '8个字符的完整组合数量
        Dim _resultList As New List(Of Byte)
        For i = 0 To _fullCount - 1 '每8个字符一组
            _resultList.AddRange(_Decode8B32Bytes(_b32HexArray(8 * i + 0), _b32HexArray(8 * i + 1), _b32HexArray(8 * i + 2), _b32HexArray(8 * i + 3),
                                                  _b32HexArray(8 * i + 4), _b32HexArray(8 * i + 5), _b32HexArray(8 * i + 6), _b32HexArray(8 * i + 7)))
        Next

        ' Tails of 7, 5, 4 or 2 characters yield 4, 3, 2 or 1 bytes. Tails of 1, 3 or 6 characters
        ' match no branch and add nothing.
        If _lastBytesCount = 7 Then '剩余7、5、4或2个字符
            _resultList.AddRange(_Decode7B32Bytes(_b32HexArray(_length - 7), _b32HexArray(_length - 6), _b32HexArray(_length - 5), _b32HexArray(_length - 4), _b32HexArray(_length - 3), _b32HexArray(_length - 2), _b32HexArray(_length - 1)))
        ElseIf _lastBytesCount = 5 Then
            _resultList.AddRange(_Decode5B32Bytes(_b32HexArray(_length - 5), _b32HexArray(_length - 4), _b32HexArray(_length - 3), _b32HexArray(_length - 2), _b32HexArray(_length - 1)))
        ElseIf _lastBytesCount = 4 Then
            _resultList.AddRange(_Decode4B32Bytes(_b32HexArray(_length - 4), _b32HexArray(_length - 3), _b32HexArray(_length - 2), _b32HexArray(_length - 1)))
        ElseIf _lastBytesCount = 2 Then
            _resultList.Add(_Decode2B32Bytes(_b32HexArray(_length - 2), _b32HexArray(_length - 1)))
        End If
        Return _resultList.ToArray()
    End Function

    '解码，返回base32-hex解码的字符串，需要输出编码格式,可用UTF8,Unicode,ASCII编码
    Public Function Decode(ByVal b32HexString As String, ByVal resultEncoding As System.Text.Encoding) As String
        Return resultEncoding.GetString(Decode(b32HexString))
    End Function


End Module
