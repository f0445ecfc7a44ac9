Option Strict On
Option Explicit On 

Imports System.Xml
Imports System.IO
Imports System.Text
Imports ObneVio.XMod.Common.Globals

Namespace Xml
    Public Module UtilityFunctions
        ''' <summary>
        ''' Parses XmlString with no resolver, so DTDs and external entities are not fetched. Text
        ''' before the first "&lt;" is dropped; a string with no "&lt;" makes Substring throw.
        ''' </summary>
        Public Function GetXmlDocFromString(ByVal XmlString As String) As XmlDocument
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            'Sometimes the XmlString contains leading whitespace.  But XmlDocument can't handle this at all!  So get rid of it.
            doc.LoadXml(XmlString.Substring(XmlString.IndexOf("<")))
            Return doc
        End Function

        ''' <summary>
        ''' Returns an XML fragment, which may have several top-level elements, indented and without
        ''' the wrapper root.
        ''' </summary>
        Public Function GetIdentedXml(ByVal XmlString As String) As String
            'XmlString can only have one root element, so I'll first add dummy root
            XmlString = "<xmod:root xmlns:xmod=""http://www.vendor.example/xmod"">" + XmlString + "</xmod:root>"
            'Sometimes the XmlString contains leading whitespace.  But XmlDocument can't handle this at all!  So get rid of it.
            Dim doc As XmlDocument = GetXmlDocFromString(XmlString)
            Dim tmpStream As New MemoryStream()
            Dim tmpWriter As New StreamWriter(tmpStream, System.Text.Encoding.UTF8)
            Dim xWriter As New XmlTextWriter(tmpWriter)
            xWriter.Formatting = Formatting.Indented
            'Write only the root element's children, not the dummy root itself.
            doc.ChildNodes(0).WriteContentTo(xWriter)
            ' Closing flushes the buffered bytes into tmpStream, and ToArray still works on a
            ' closed MemoryStream.
            tmpWriter.Close()
            Dim tmpBytes() As Byte = tmpStream.ToArray()
            Dim encoding As New UTF8Encoding()
            Dim indentedXML As String = encoding.GetChars(tmpBytes)
            ' The UTF8 StreamWriter writes a byte order mark, which GetChars keeps as a leading
            ' character; trimming removes it.
            indentedXML = indentedXML.TrimStart(ChrW(&HFEFF))
            'Remove the dummy element addition
            indentedXML = indentedXML.Replace(" xmlns:xmod=""http://www.vendor.example/xmod""", "")
            Return indentedXML
        End Function

        ''' <summary>
        ''' The byte order mark decides first. Without one, any of the first 101 bytes (0 to 100, or
        ''' all of a shorter buffer) above 127 gives Unknown, and plain 7-bit text gives Utf7.
        ''' </summary>
        Public Function GetTextEncoding(ByVal buffer As Byte()) As TextEncoding
            'This function is used to parse XML extracted from the Manifest file embedded in the package, to get the XML Text encoding 
            'This function resides in this module so as to make use of the TextEncoding enum
            If buffer(0) = &HFF And buffer(1) = &HFE Then Return TextEncoding.Utf16LittleEndian
            If buffer(0) = &HFE And buffer(1) = &HFF Then Return TextEncoding.Utf16BigEndian
            If buffer(0) = &HEF And buffer(1) = &HBB And buffer(2) = &HBF Then Return TextEncoding.Utf8
            For counter As Integer = 0 To Math.Min(100, buffer.Length - 1)
                If buffer(counter) > 127 Then Return TextEncoding.Unknown
            Next
            Return TextEncoding.Utf7
        End Function
    End Module
End Namespace
