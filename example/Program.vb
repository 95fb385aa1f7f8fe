Imports System.Text
Imports BaseXCodecs

Module Program

    Sub Main()
        Dim text = "Hello, BaseX!"
        ' Walks every member of the Codec enum, so each one gets an encode-then-decode round trip.
        For Each codec As Codec In [Enum].GetValues(GetType(Codec))
            Dim encoded = BaseXCodec.Encode(text, Encoding.UTF8, codec)
            Console.WriteLine("{0,-10} {1} -> {2}", codec, encoded, BaseXCodec.Decode(encoded, codec, Encoding.UTF8))
        Next
        Console.WriteLine("Base64 -> Base32: {0}", BaseXCodec.Convert("Zm9vYmFy", Codec.Base64, Codec.Base32))
        ' The sample holds a space, '+' and '=', all of which XText escapes as '+' followed by two
        ' hex digits.
        Dim xText = XTextCodec.Encode("a b+c=d", Encoding.UTF8)
        Console.WriteLine("XText      {0} -> {1}", xText, XTextCodec.Decode(xText, Encoding.UTF8))
    End Sub

End Module
