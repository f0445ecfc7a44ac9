Imports ObneVio.XMod.Common.Globals
Imports ObneVio.Xml.UtilityFunctions
Imports Xunit

Public Class UtilityFunctionsTests

    ' 101 bytes of plain text, the prefix first.
    Private Shared Function Buffer(ByVal ParamArray prefix As Byte()) As Byte()
        ' 97 is ASCII "a", so the buffer is plain 7-bit text apart from the given prefix.
        Dim bytes As Byte() = Enumerable.Repeat(CByte(97), 101).ToArray()
        prefix.CopyTo(bytes, 0)
        Return bytes
    End Function

    <Fact>
    Public Sub XmlHelpersParseIndentAndDetectEncoding()
        ' The text before the first "<" is skipped.
        Assert.Equal("root", GetXmlDocFromString("junk" & vbCrLf & " <root><a /></root>").DocumentElement.Name)

        ' Children are indented by two spaces, several top-level elements are allowed, and text
        ' that is not XML comes back unchanged.
        Dim indented As String = GetIdentedXml("<a><b>1</b></a><c>2</c>")
        Assert.Equal("<a>|  <b>1</b>|</a>|<c>2</c>", indented.Replace(vbCrLf, "|").Replace(vbLf, "|"))
        Assert.Equal("just text", GetIdentedXml("just text"))

        ' A byte-order mark selects UTF-16 LE, UTF-16 BE or UTF-8. Without one, a single byte
        ' above 127, even at the last position, gives Unknown, while pure 7-bit text gives Utf7.
        Assert.Equal(TextEncoding.Utf16LittleEndian, GetTextEncoding(Buffer(&HFF, &HFE)))
        Assert.Equal(TextEncoding.Utf16BigEndian, GetTextEncoding(Buffer(&HFE, &HFF)))
        Assert.Equal(TextEncoding.Utf8, GetTextEncoding(Buffer(&HEF, &HBB, &HBF)))
        Dim high As Byte() = Buffer()
        high(100) = 200
        Assert.Equal(TextEncoding.Unknown, GetTextEncoding(high))
        Assert.Equal(TextEncoding.Utf7, GetTextEncoding(Buffer()))
    End Sub

End Class
