''' <summary>
''' Routes encode, decode and validation calls to the per-format module picked by a Codec value. It
''' converts text between formats by decoding to bytes and re-encoding them. Each function is a
''' Select Case on Codec, so a new format needs a Codec member and a Case in every function, with
''' Convert having two. A Codec value that has no Case falls to Case Else, which yields Nothing,
''' False or an empty byte array depending on the function.
''' </summary>
Public Module BaseXCodec

    ''' <summary>
    ''' Only 0 to 4 have a Case below; any other Integer cast to Codec reaches Case Else.
    ''' </summary>
    Public Enum Codec
        Base64 = 0
        Base64Url = 1
        Base32 = 2
        Base32Hex = 3
        Base16 = 4
    End Enum

    ''' <summary>
    ''' The conversion goes through bytes. For example, "TQ==" from Base64 to Base32Hex decodes to
    ''' byte 77 and re-encodes as "9K======".
    ''' </summary>
    Public Function Convert(ByVal BaseXString As String, ByVal BaseXCodec As Codec, ByVal BaseYCodec As Codec) As String
        Dim _result As String = ""
        Dim _bytes As Byte() '字节数组
        Select Case BaseXCodec
            Case Codec.Base64
                _bytes = Base64Codec.Decode(BaseXString)
            Case Codec.Base64Url
                _bytes = Base64UrlCodec.Decode(BaseXString)
            Case Codec.Base32
                _bytes = Base32Codec.Decode(BaseXString)
            Case Codec.Base32Hex
                _bytes = Base32HexCodec.Decode(BaseXString)
            Case Codec.Base16
                _bytes = Base16Codec.Decode(BaseXString)
            Case Else
                ' An unknown source codec leaves an empty array, and the Base64, Base64Url and
                ' Base32Hex encoders return Nothing for it.
                _bytes = New Byte() {}
        End Select
        Select Case BaseYCodec
            Case Codec.Base64
                _result = Base64Codec.Encode(_bytes)
            Case Codec.Base64Url
                _result = Base64UrlCodec.Encode(_bytes)
            Case Codec.Base32
                _result = Base32Codec.Encode(_bytes)
            Case Codec.Base32Hex
                _result = Base32HexCodec.Encode(_bytes)
            Case Codec.Base16
                _result = Base16Codec.Encode(_bytes)
            Case Else
                ' An unknown target codec returns Nothing instead of throwing.
                _result = Nothing
        End Select

        Return _result
    End Function

    ''' <summary>
    ''' Only the alphabet and padding of the encoded text are checked for each format. An unknown
    ''' codec is reported as invalid.
    ''' </summary>
    Public Function IsValid(ByVal bXString As String, ByVal bXCodec As Codec) As Boolean

        Select Case bXCodec
            Case Codec.Base64
                Return Base64Codec.IsValid(bXString)
            Case Codec.Base64Url
                Return Base64UrlCodec.IsValid(bXString)
            Case Codec.Base32
                Return Base32Codec.IsValid(bXString)
            Case Codec.Base32Hex
                Return Base32HexCodec.IsValid(bXString)
            Case Codec.Base16
                Return Base16Codec.IsValid(bXString)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' sourceEncoding turns the string into bytes first, so decoding back to text needs that same
    ''' Encoding.
    ''' </summary>
    Public Function Encode(ByVal sourceString As String, ByVal sourceEncoding As System.Text.Encoding, ByVal bXCodec As Codec) As String
        Select Case bXCodec
            Case Codec.Base64
                Return Base64Codec.Encode(sourceString, sourceEncoding)
            Case Codec.Base64Url
                Return Base64UrlCodec.Encode(sourceString, sourceEncoding)
            Case Codec.Base32
                Return Base32Codec.Encode(sourceString, sourceEncoding)
            Case Codec.Base32Hex
                Return Base32HexCodec.Encode(sourceString, sourceEncoding)
            Case Codec.Base16
                Return Base16Codec.Encode(sourceString, sourceEncoding)
            Case Else
                Return Nothing
        End Select
    End Function
    Public Function Encode(ByVal sourceBytes() As Byte, ByVal bXCodec As Codec) As String
        Select Case bXCodec
            Case Codec.Base64
                Return Base64Codec.Encode(sourceBytes)
            Case Codec.Base64Url
                Return Base64UrlCodec.Encode(sourceBytes)
            Case Codec.Base32
                Return Base32Codec.Encode(sourceBytes)
            Case Codec.Base32Hex
                Return Base32HexCodec.Encode(sourceBytes)
            Case Codec.Base16
                Return Base16Codec.Encode(sourceBytes)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' resultEncoding turns the decoded bytes into text and must match the Encoding used when
    ''' encoding; unknown codecs return Nothing.
    ''' </summary>
    Public Function Decode(ByVal bXString As String, ByVal bXCodec As Codec, ByVal resultEncoding As System.Text.Encoding) As String
        Select Case bXCodec
            Case Codec.Base64
                Return Base64Codec.Decode(bXString, resultEncoding)
            Case Codec.Base64Url
                Return Base64UrlCodec.Decode(bXString, resultEncoding)
            Case Codec.Base32
                Return Base32Codec.Decode(bXString, resultEncoding)
            Case Codec.Base32Hex
                Return Base32HexCodec.Decode(bXString, resultEncoding)
            Case Codec.Base16
                Return Base16Codec.Decode(bXString, resultEncoding)
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Unknown codecs return Nothing here, unlike Convert, which uses an empty array instead.
    ''' </summary>
    Public Function Decode(ByVal bXString As String, ByVal bXCodec As Codec) As Byte()
        Select Case bXCodec
            Case Codec.Base64
                Return Base64Codec.Decode(bXString)
            Case Codec.Base64Url
                Return Base64UrlCodec.Decode(bXString)
            Case Codec.Base32
                Return Base32Codec.Decode(bXString)
            Case Codec.Base32Hex
                Return Base32HexCodec.Decode(bXString)
            Case Codec.Base16
                Return Base16Codec.Decode(bXString)
            Case Else
                Return Nothing
        End Select
    End Function

End Module
