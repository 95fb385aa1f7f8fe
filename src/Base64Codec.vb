''' <summary>
''' Converts between bytes and standard base64 text, in which each character carries 6 bits drawn
''' from A-Z, a-z, 0-9, '+' and '/'. Encode packs every 3 bytes into 4 characters and writes a 1- or
''' 2-byte tail as 2 or 3 characters, padded with '=' to 4. Decode strips trailing '=', maps each
''' character to its table index, and rebuilds 3 bytes per 4 indexes plus a 3- or 2-index tail.
''' IsValid checks only padding position and alphabet; the string overloads convert through a
''' caller-chosen Encoding.
''' </summary>
Public Module Base64Codec
    '标准base64地址表
    Private _Base64Alphabet As Char() = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/".ToCharArray()

    '每3个字节转成4字符组成的字符串（4个字符，每个字符6个bit表示，共24bit，即把3个字节拆分到4个字符中）
    Private Function _Encode3BytesTo4Chars(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte) As String
        ' Byte shifts drop bits above bit 7, so b0 << 6 >> 2 keeps b0's low 2 bits at bits 5 and
        ' 4. For example, "Man" (77, 97, 110) gives indexes 19, 22, 5, 46, which is "TWFu".
        Return _Base64Alphabet(b0 >> 2) &
               _Base64Alphabet(b0 << 6 >> 2 Or b1 >> 4) &
               _Base64Alphabet(b1 << 4 >> 2 Or b2 >> 6) &
               _Base64Alphabet(b2 << 2 >> 2)
    End Function

    '2个字节转成4字符组成的字符串，不足4字符用“=”补全（3个字符，共18个bit，因此在最后补1个=）
    Private Function _Encode2BytesTo4Chars(ByVal b0 As Byte, ByVal b1 As Byte) As String
        ' The third index is b1's low 4 bits over two zero bits, and one '=' pads the group.
        Return _Base64Alphabet(b0 >> 2) & _Base64Alphabet(b0 << 6 >> 2 Or b1 >> 4) & _Base64Alphabet(b1 << 4 >> 2) & "="
    End Function

    '1个字节转成4字符组成的字符串，不足4字符用“=”补全（2个字符，共12个bit，因此在最后补2个=）
    Private Function _Encode1BytesTo4Chars(ByVal b0 As Byte) As String
        ' For example, 77 gives 19 ('T') and (77 << 6 >> 2) = 16 ('Q'), so the result is "TQ==".
        Return _Base64Alphabet(b0 >> 2) & _Base64Alphabet(b0 << 6 >> 2) & "=="
    End Function

    '以4个字符的索引值为一组进行解码，每个6bit，共24bit，打包成3个字节
    Private Function _Decode4B64Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte) As Byte()
        ' Indexes from 0 to 63 are regrouped as 6+2, 4+4 and 2+6 bits into three bytes.
        Dim _bytes = New Byte(2) {}

        _bytes(0) = b0 << 2 Or b1 >> 4
        _bytes(1) = b1 << 4 Or b2 >> 2
        _bytes(2) = b2 << 6 Or b3
        Return _bytes
    End Function

    '剩余3个字符，打包成2个字节
    Private Function _Decode3B64Bytes(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte) As Byte()
        Dim _bytes = New Byte(1) {}

        _bytes(0) = b0 << 2 Or b1 >> 4
        _bytes(1) = b1 << 4 Or b2 >> 2
        Return _bytes
    End Function

    '剩余2个字符，打包成1个字节
    Private Function _Decode2B64Bytes(ByVal b0 As Byte, ByVal b1 As Byte) As Byte
        ' For example, 19 and 16 give 76 Or 1 = 77; the low 4 bits of b1 are padding and are
        ' dropped.
        Return b0 << 2 Or b1 >> 4
    End Function

    '说明：此方法验证的是base64编码后的字符串是否合法，不能用于判断原字符串是否合法
    '1、只包含base64地址A-Z,a-z,0-9,+/，2、补全“=”号只有一个等号或连续两个等号，3、如果有等号，那么一定在尾部
    Public Function IsValid(ByVal b64String As String) As Boolean
        '1、检测等号的位置，只有0-2个等号
        If b64String.IndexOf("=") >= 0 AndAlso b64String.IndexOf("=") < b64String.Length - 2 Then
            ' The first '=' must lie in the last 2 positions; "TQ==" has it at index 2 = 4 - 2 and
            ' passes. Group length is not checked, and a Nothing string throws at IndexOf.
            Return False
        End If

        '2、验证字符是否都在base64编码表中
        For Each _c As Char In b64String.TrimEnd("="c).ToCharArray()
            ' '-' and '_' are not in this table, so base64url text fails here.
            If Not _Base64Alphabet.Contains(_c) Then
                Return False
            End If
        Next
        Return True

    End Function

    '编码，返回base64编码的字符串
    Public Function Encode(ByVal sourceBytes As Byte()) As String

        ' Both Nothing and empty input return Nothing, not an empty string.
        If Not sourceBytes Is Nothing AndAlso sourceBytes.Count > 0 Then
            Dim _result As String = ""
            Dim _length As Integer = sourceBytes.Count '原字节数组长度
            Dim _lastBytesCount As Integer = _length Mod 3 '字节数组不是3的倍数，最后剩余字节数
            ' The division is exact since the remainder was removed first. For example, 5 bytes
            ' give 1 group and a 2-byte tail read from indexes 3 and 4.
            Dim _fullCount As Integer = (_length - _lastBytesCount) / 3 '字节数组中3字节的完整组合数量
            For i = 0 To _fullCount - 1 '每3个字节一组
                _result &= _Encode3BytesTo4Chars(sourceBytes(3 * i + 0), sourceBytes(3 * i + 1), sourceBytes(3 * i + 2))
            Next
            If _lastBytesCount = 2 Then '剩余2或1个字节，补充“=”号
                _result &= _Encode2BytesTo4Chars(sourceBytes(_length - 2), sourceBytes(_length - 1))
            ElseIf _lastBytesCount = 1 Then
                _result &= _Encode1BytesTo4Chars(sourceBytes(_length - 1))
            End If
            Return _result
        Else
            Return Nothing
        End If

    End Function

    '编码，返回base64编码的字符串，需要输入编码格式,可用UTF8,Unicode,ASCII编码
    Public Function Encode(ByVal sourceString As String, ByVal sourceEncoding As System.Text.Encoding) As String
        Return Encode(sourceEncoding.GetBytes(sourceString))
    End Function

    '解码，返回base64解码的字节数组
    Public Function Decode(ByVal b64String As String) As Byte()
        Dim input = b64String.TrimEnd(Char.Parse("="))
        ' A character outside the table, such as '-' or whitespace, gives IndexOf -1, and CByte
        ' then throws an OverflowException.
        Dim _b64Array = input.ToCharArray.Select(Function(_c) CByte(Array.IndexOf(_Base64Alphabet, _c))).ToArray
        Dim _length As Integer = _b64Array.Count '字符数
        Dim _lastBytesCount As Integer = _length Mod 4 '字符数不是4的倍数，最后剩余字符数

        Dim _fullCount As Integer = (_length - _lastBytesCount) / 4 '4个字符的完整组合数量
        Dim _resultList As New List(Of Byte)
        For i = 0 To _fullCount - 1 '每4个字符一组
            _resultList.AddRange(_Decode4B64Bytes(_b64Array(4 * i + 0), _b64Array(4 * i + 1), _b64Array(4 * i + 2), _b64Array(4 * i + 3)))
        Next

        ' Tails of 2 or 3 characters yield 1 or 2 bytes, and a single leftover character adds
        ' nothing.
        If _lastBytesCount = 2 Then '剩余2或3个字符
            _resultList.Add(_Decode2B64Bytes(_b64Array(_length - 2), _b64Array(_length - 1)))
        ElseIf _lastBytesCount = 3 Then
            _resultList.AddRange(_Decode3B64Bytes(_b64Array(_length - 3), _b64Array(_length - 2), _b64Array(_length - 1)))
        End If
        Return _resultList.ToArray()
    End Function

    '解码，返回base64解码的字符串，需要输出编码格式,可用UTF8,Unicode,ASCII编码
    Public Function Decode(ByVal b64String As String, ByVal resultEncoding As System.Text.Encoding) As String
        Return resultEncoding.GetString(Decode(b64String))
    End Function


End Module
