Imports System.IO
Imports System.Xml
Imports ObneVio.XMod
Imports Xunit

Public Class XModInfoTests

    Private Shared Function Sample() As XModInfo
        ' InstanceData starts with spaces, which the round trip is expected to trim.
        Return New XModInfo With {
            .XModId = 5, .PortalId = 2, .FormId = 3, .AddUser = 10, .UpdateUser = 11, .Approved = True,
            .DateAdded = #6/5/2004 3:14:17 PM#, .DateModified = #6/6/2004#, .DisplayDate = #6/7/2004#,
            .ExpiryDate = #6/8/2005#, .InstanceData = "  <instance><title>T</title></instance>"}
    End Function

    Private Shared Function Loaded(ByVal xml As String) As XModInfo
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Dim info As New XModInfo
        info.LoadFromXmlNode(doc.DocumentElement)
        Return info
    End Function

    ''' <summary>
    ''' UpdateUser is left out of this array and checked on its own.
    ''' </summary>
    Private Shared Function Values(ByVal x As XModInfo) As Object()
        Return {x.XModId, x.PortalId, x.FormId, x.AddUser, x.Approved, x.InstanceData,
                x.DateAdded, x.DateModified, x.DisplayDate, x.ExpiryDate}
    End Function

    <Fact>
    Public Sub RowsWrittenLoadBack()
        Dim original As XModInfo = Sample()
        Dim expected As Object() = Values(original)
        expected(5) = "<instance><title>T</title></instance>"

        ' CreateXmlTag names the element as asked, and LoadFromXmlNode reads its attributes back.
        Dim tag As String = original.CreateXmlTag("entry")
        Assert.StartsWith("<entry ", tag)
        Dim created As XModInfo = Loaded(tag)
        Assert.Equal(expected, Values(created))
        Assert.Equal(11, created.UpdateUser)

        Dim sw As New StringWriter
        ' The XML declaration is omitted so the written row parses as a single element.
        Dim xw As XmlWriter = XmlWriter.Create(sw, New XmlWriterSettings With {.OmitXmlDeclaration = True})
        original.WriteXmlTag(xw)
        xw.Flush()
        Dim written As XModInfo = Loaded(sw.ToString())
        Assert.Equal(expected, Values(written))
        Assert.Equal(11, written.UpdateUser)

        ' Empty or unparseable attributes fall back to defaults: ids become -1, "yes" reads as not
        ' approved, and instance data becomes "". The display date becomes 1/1/1800, the expiry
        ' becomes 12/31/9999, and the other dates become Date.MinValue. Attributes that are
        ' missing get the same defaults.
        Dim defaults As XModInfo = Loaded("<row xmodid=""x1"" portalid="""" approved=""yes"" displaydate=""soon"" />")
        Assert.Equal(New Object() {-1, -1, -1, -1, False, "", Date.MinValue, Date.MinValue, #1/1/1800#, #12/31/9999#},
                     Values(defaults))
        Assert.Equal(-1, defaults.UpdateUser)
    End Sub

End Class
