Imports System.Text
Imports BaseXCodecs
Imports Xunit

Public Class CodecTests

    ' RFC 4648 vectors for "f" to "foobar", encoded and decoded back through BaseXCodec.
    <Theory>
    <InlineData(Codec.Base64, "Zg==,Zm8=,Zm9v,Zm9vYg==,Zm9vYmE=,Zm9vYmFy")>
    <InlineData(Codec.Base64Url, "Zg==,Zm8=,Zm9v,Zm9vYg==,Zm9vYmE=,Zm9vYmFy")>
    <InlineData(Codec.Base32, "MY======,MZXQ====,MZXW6===,MZXW6YQ=,MZXW6YTB,MZXW6YTBOI======")>
    <InlineData(Codec.Base32Hex, "CO======,CPNG====,CPNMU===,CPNMUOG=,CPNMUOJ1,CPNMUOJ1E8======")>
    <InlineData(Codec.Base16, "66,666F,666F6F,666F6F62,666F6F6261,666F6F626172")>
    Public Sub EncodesAndDecodesRfc4648Vectors(codec As Codec, expected As String)
        Dim encoded = expected.Split(","c)
        For I As Integer = 0 To encoded.Length - 1
            Dim text = "foobar".Substring(0, I + 1)
            ' The Base64Url row equals the Base64 row because none of these inputs produces the
            ' 6-bit values 62 or 63, the only ones the two alphabets map differently.
            Assert.Equal(encoded(I), BaseXCodec.Encode(text, Encoding.UTF8, codec))
            Assert.Equal(text, BaseXCodec.Decode(encoded(I), codec, Encoding.UTF8))
            Assert.Equal(Encoding.UTF8.GetBytes(text), BaseXCodec.Decode(encoded(I), codec))
        Next
    End Sub

    <Fact>
    Public Sub Base64UrlUsesDashAndUnderscoreAndTakesUnpaddedInput()
        ' 0xFB 0xFF splits into 6-bit groups 62, 63 and 60 (zero-filled), which gives "+/8" or
        ' "-_8", plus one '=' for the two-byte tail.
        Dim bytes As Byte() = {&HFB, &HFF}
        Assert.Equal("+/8=", Base64Codec.Encode(bytes))
        Assert.Equal("-_8=", BaseXCodec.Encode(bytes, Codec.Base64Url))
        Assert.Equal(bytes, Base64UrlCodec.Decode("-_8"))
    End Sub

    <Fact>
    Public Sub XTextEscapesPlusEqualsAndNonPrintableBytesAndDecodesBack()
        Dim encoded = XTextCodec.Encode("a b+c=d é", Encoding.UTF8)
        ' 'é' is the two UTF-8 bytes C3 A9, and each is escaped on its own.
        Assert.Equal("a+20b+2Bc+3Dd+20+C3+A9", encoded)
        Assert.Equal("a b+c=d é", XTextCodec.Decode(encoded, Encoding.UTF8))
        ' An escape cut short after one hex digit throws IndexOutOfRangeException instead of
        ' returning partial text.
        Assert.Throws(Of IndexOutOfRangeException)(Function() XTextCodec.Decode("ab+4", Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub IsValidChecksTableCaseAndPaddingPlaceButNotLength()
        Assert.True(BaseXCodec.IsValid("Zm9vYg==", Codec.Base64))
        ' A single character passes although it is not a full group, because length is not
        ' checked.
        Assert.True(BaseXCodec.IsValid("A", Codec.Base64))
        Assert.True(BaseXCodec.IsValid("", Codec.Base32))
        Assert.False(BaseXCodec.IsValid("Zm=vYg", Codec.Base64))
        Assert.False(BaseXCodec.IsValid("Zm9/", Codec.Base64Url))
        Assert.False(BaseXCodec.IsValid("AAAAA=A=", Codec.Base32))
        Assert.False(BaseXCodec.IsValid("my======", Codec.Base32))
        ' 'W' lies outside the Base32Hex alphabet, which ends at 'V'.
        Assert.False(BaseXCodec.IsValid("CPNMUOW=", Codec.Base32Hex))
        Assert.False(BaseXCodec.IsValid("CPNMUO=G", Codec.Base32Hex))
        Assert.False(BaseXCodec.IsValid("666f", Codec.Base16))
    End Sub

    <Fact>
    Public Sub ConvertDecodesThenEncodesSoPaddingIsRebuilt()
        ' Padding is rebuilt from the decoded byte count, so four bytes give one trailing '=' in
        ' Base32.
        Assert.Equal("MZXW6YQ=", BaseXCodec.Convert("Zm9vYg==", Codec.Base64, Codec.Base32))
        Assert.Equal("Zm9vYg==", BaseXCodec.Convert("Zm9vYg", Codec.Base64Url, Codec.Base64))
        Assert.Equal("666F6F62", BaseXCodec.Convert("CPNMUOG=", Codec.Base32Hex, Codec.Base16))
    End Sub

    <Fact>
    Public Sub UnknownCodecGivesNothingOrFalseWithoutThrowing()
        ' Casting 7 into Codec gives an unknown member, for which each entry point returns Nothing
        ' or False.
        Dim unknown = CType(7, Codec)
        Assert.Null(BaseXCodec.Encode("foo", Encoding.UTF8, unknown))
        Assert.Null(BaseXCodec.Encode(New Byte() {1}, unknown))
        Assert.Null(BaseXCodec.Decode("Zg==", unknown, Encoding.UTF8))
        Assert.Null(BaseXCodec.Decode("Zg==", unknown))
        Assert.False(BaseXCodec.IsValid("Zg==", unknown))
        Assert.Null(BaseXCodec.Convert("Zg==", unknown, Codec.Base16))
        Assert.Null(BaseXCodec.Convert("Zg==", Codec.Base64, unknown))
    End Sub

    <Fact>
    Public Sub EmptyInputEncodesToNothingAndForeignCharactersThrow()
        ' Empty text and a Nothing byte array both encode to Nothing rather than to an empty
        ' string.
        Assert.Null(BaseXCodec.Encode("", Encoding.UTF8, Codec.Base32))
        Assert.Null(Base16Codec.Encode(Nothing))
        ' A character outside a decoder's alphabet surfaces as OverflowException.
        Assert.Throws(Of OverflowException)(Function() Base64Codec.Decode("Zm9-"))
        Assert.Throws(Of OverflowException)(Function() Base32Codec.Decode("my======"))
        Assert.Throws(Of OverflowException)(Function() Base16Codec.Decode("0G"))
    End Sub

End Class
