Imports System.Web
Imports ObneVio.Components
Imports Xunit

Public Class SecureQueryStringTests

    ' Reads the secure parameter back from a link as a page reads its query string.
    Private Shared Function FromLink(ByVal query As SecureQueryString) As SecureQueryString
        Dim link As String = "/Default.aspx?tabid=5&xmq=" & query.ToString()
        ' The token goes through ParseQueryString, which URL-decodes it, so the output of ToString
        ' must survive that decoding.
        Return New SecureQueryString(HttpUtility.ParseQueryString(link.Substring(link.IndexOf("?"c)))("xmq"))
    End Function

    <Fact>
    Public Sub ValuesComeBackFromTheLink()
        Dim expires As Date = Date.Now.AddHours(1)
        ' ExpireTime is compared exactly after the round trip, so sub-second ticks are removed
        ' first; for example, 10:00:00.750 becomes 10:00:00.
        expires = expires.AddTicks(-(expires.Ticks Mod TimeSpan.TicksPerSecond))
        Dim query As New SecureQueryString
        query("formid") = "12"
        query("mode") = "edit"
        query.ExpireTime = expires

        Dim read As SecureQueryString = FromLink(query)
        Assert.Equal("12", read("formid"))
        Assert.Equal("edit", read("mode"))
        Assert.Equal(expires, read.ExpireTime)
        ' Count is one more than the two values set.
        Assert.Equal(2, read.Count - 1)

        ' A value containing "=", "&", a space and a non-ASCII letter survives being encoded
        ' again, and the expiry is kept.
        read("mode") = "a=b&c Zoë"
        Dim again As SecureQueryString = FromLink(read)
        Assert.Equal({"12", "a=b&c Zoë"}, {again("formid"), again("mode")})
        Assert.Equal(expires, again.ExpireTime)

        query.ExpireTime = Date.Now.AddMinutes(-1)
        ' A past expiry throws ExpiredQueryStringException when the token is read. Both text that
        ' is not base64 and base64 text that is not a token produced by ToString throw
        ' InvalidQueryStringException.
        Assert.Throws(Of ExpiredQueryStringException)(Function() FromLink(query))
        Assert.Throws(Of InvalidQueryStringException)(Function() New SecureQueryString("not base64!"))
        Assert.Throws(Of InvalidQueryStringException)(Function() New SecureQueryString("AAAAAAAAAAA="))
    End Sub

End Class
