Imports System.Web
Imports ObneVio.Components
Imports ObneVio.XMod

Module Program
    Sub Main()
        ' A form's instance data: one single-value field and one multi-value field.
        Dim data As New InstanceData("<instance><title>Spring fair</title><days><items>" &
            "<item><label>Saturday</label><value>sat</value></item>" &
            "<item><label>Sunday</label><value>sun</value></item></items></days></instance>")
        Console.WriteLine("title: " & data.GetField("title").Values.Item(0).Value)
        For Each item As InstanceData.ListItem In data.GetField("days").Values
            Console.WriteLine("days: " & item.Text & " = " & item.Value)
        Next

        ' Two values carried in an encrypted query string, read back as the target page would.
        Dim query As New SecureQueryString
        query("formid") = "12"
        query("mode") = "edit"
        Dim link As String = "/Default.aspx?tabid=5&xmq=" & query.ToString()
        Console.WriteLine("link: " & link)
        Dim received As New SecureQueryString(HttpUtility.ParseQueryString(link.Substring(link.IndexOf("?"c)))("xmq"))
        Console.WriteLine("formid: " & received("formid"))
        Console.WriteLine("mode: " & received("mode"))
    End Sub
End Module
