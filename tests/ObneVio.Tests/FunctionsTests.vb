Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Principal
Imports System.Threading
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Security.Roles
Imports ObneVio.XMod
Imports ObneVio.XMod.Common
Imports Xunit

''' <summary>
''' Each test runs the ObneVio.XMod functions against in-memory host state. Roles added through the
''' stub RoleController stay in one shared list for the whole run. The current user is whatever
''' principal the last SignIn put on the thread. Each test uses its own portal ids (101 to 105), so
''' the roles added by one test do not appear in another test's portal lookup.
''' </summary>
Public Class FunctionsTests

    ''' <summary>
    ''' The stub numbers a new role by the count of roles across all portals, so the id depends on
    ''' which tests ran first; callers keep the returned id instead of assuming a value.
    ''' </summary>
    Private Shared Function AddRole(ByVal PortalId As Integer, ByVal RoleName As String) As Integer
        Return New RoleController().AddRole(New RoleInfo With {.PortalID = PortalId, .RoleName = RoleName})
    End Function

    ''' <summary>
    ''' Item values are positions counted from one, so NewList("a", "b", "c") gives a=1, b=2 and
    ''' c=3; the roles tests use these values as role ids.
    ''' </summary>
    Private Shared Function NewList(ByVal ParamArray texts As String()) As ListControl
        Dim lst As ListControl = New ListBox
        For i As Integer = 0 To texts.Length - 1
            lst.Items.Add(New ListItem(texts(i), CStr(i + 1)))
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Texts of the selected items in list order, joined by commas, or "" when nothing is selected.
    ''' </summary>
    Private Shared Function Selected(ByVal lst As ListControl) As String
        Return String.Join(",", lst.Items.Cast(Of ListItem)().Where(Function(i) i.Selected).Select(Function(i) i.Text))
    End Function

    ''' <summary>
    ''' GenericPrincipal answers IsInRole from these names, and the stub PortalSecurity reads them
    ''' through Thread.CurrentPrincipal.
    ''' </summary>
    Private Shared Sub SignIn(ByVal ParamArray roles As String())
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("ann"), roles)
    End Sub

    ''' <summary>
    ''' Port 0 makes the system pick an unused loopback port. The listener is stopped at once, so
    ''' the port can be handed to HttpListener or left closed so that a connection to it is refused.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub LoadRolesListControlFillsOnePortalsRoles()
        Dim editors As Integer = AddRole(101, "Editors")
        Dim members As Integer = AddRole(101, "Members")
        ' This role belongs to portal 102 and must not show up when portal 101 is loaded.
        AddRole(102, "Other portal")
        Dim lst As ListControl = New DropDownList
        ' The stale item shows that the list is emptied before it is filled; afterwards each
        ' item's text is the role name and its value is the role id.
        lst.Items.Add("stale")

        LoadRolesListControl(lst, 101)

        Assert.Equal({"Editors", "Members"}, lst.Items.Cast(Of ListItem)().Select(Function(i) i.Text))
        Assert.Equal({CStr(editors), CStr(members)}, lst.Items.Cast(Of ListItem)().Select(Function(i) i.Value))
    End Sub

    <Fact>
    Public Sub RolesSelectionSavedAndRestored()
        Dim lst As ListControl = NewList("a", "b", "c")
        lst.Items(0).Selected = True
        lst.Items(2).Selected = True
        ' Items 0 and 2 are selected, so their values 1 and 3 are joined, with ";" when no
        ' separator is given.
        Assert.Equal("1;3", CreateRolesList(lst))
        Assert.Equal("1,3", CreateRolesList(lst, ","))

        ' The selection is replaced, not added to: "2;3" selects b and c, and clears a, which was
        ' selected before.
        SelectRolesFromList(lst, "2;3")
        Assert.Equal("b,c", Selected(lst))
        SelectRolesFromList(lst, "1,2", ",")
        Assert.Equal("a,b", Selected(lst))
    End Sub

    <Fact>
    Public Sub SelectUserRolesInListSelectsTheCurrentUsersRoles()
        ' The principal holds Editors and Writers. Members was selected beforehand, and the test
        ' expects it to end up deselected, so the selection follows the user's role names and is
        ' not added to.
        SignIn("Editors", "Writers")
        Dim lst As ListControl = NewList("Editors", "Members", "Writers")
        lst.Items(1).Selected = True

        SelectUserRolesInList(lst, 1, 103)

        Assert.Equal("Editors,Writers", Selected(lst))
    End Sub

    <Fact>
    Public Sub UserIsInRolesByIdAndByName()
        Dim editors As Integer = AddRole(104, "Editors")
        Dim members As Integer = AddRole(104, "Members")
        SignIn("Editors")

        ' Each id is looked up among the given portal's roles, and that role's name is checked
        ' against the principal. Members plus Editors passes because Editors is held. Under portal
        ' 105 the id matches no role, so the result is False. Empty and Nothing give False without
        ' throwing.
        Assert.True(UserIsInRoles(members & ";" & editors, 1, 104))
        Assert.False(UserIsInRoles(CStr(members), 1, 104))
        Assert.False(UserIsInRoles(CStr(editors), 1, 105))
        Assert.False(UserIsInRoles("", 1, 104))
        Assert.False(UserIsInRoles(Nothing, 1, 104))

        ' The names are split on the given separator, and one held name is enough to return True.
        Assert.True(UserIsInRolesByRoleName("Members,Editors", ","))
        Assert.False(UserIsInRolesByRoleName("Members,Writers", ","))
        Assert.False(UserIsInRolesByRoleName(""))
        Assert.False(UserIsInRolesByRoleName(Nothing))
    End Sub

    <Fact>
    Public Sub TruncateStringCutsWithEllipsis()
        ' The text is 32 characters long. At 21, the default form drops the partial word "for" and
        ' gives "Forms and lists...". Passing False keeps the characters up to "f". A limit equal
        ' to the length returns the text unchanged, and Nothing gives "".
        Const text As String = "Forms and lists for every portal"
        Assert.Equal("Forms and lists...", TruncateString(text, 21))
        Assert.Equal("Forms and lists f...", TruncateString(text, 21, False))
        Assert.Equal(text, TruncateString(text, text.Length))
        Assert.Equal("", TruncateString(Nothing, 5))
    End Sub

    <Fact>
    Public Sub PostDataReturnsTheServersAnswer()
        Dim port As Integer = FreePort()
        Dim url As String = "http://127.0.0.1:" & port & "/post/"
        Using listener As New HttpListener
            listener.Prefixes.Add(url)
            listener.Start()
            ' The server echoes the HTTP method and the body it received. The answer therefore
            ' shows that PostData sent a POST carrying the given form data and returned the
            ' response body as text.
            Dim server As Task = Task.Run(
                Sub()
                    Dim ctx As HttpListenerContext = listener.GetContext()
                    Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                    Dim answer As Byte() = Text.Encoding.ASCII.GetBytes(ctx.Request.HttpMethod & " " & body)
                    ctx.Response.OutputStream.Write(answer, 0, answer.Length)
                    ctx.Response.Close()
                End Sub)

            Assert.Equal("POST a=1&b=2", PostData(url, "a=1&b=2"))
            ' The wait confirms that the server task finished after handling the one request.
            Assert.True(server.Wait(5000))
        End Using

        ' No listener is open on this port, so the connection fails. PostData is expected to
        ' return some non-empty text without the echo instead of throwing.
        Dim refused As String = PostData("http://127.0.0.1:" & FreePort() & "/", "a=1")
        Assert.False(String.IsNullOrEmpty(refused))
        Assert.DoesNotContain("POST", refused)
    End Sub

    <Fact>
    Public Sub GetAttributesKeepsTheFirstValueOfEachName()
        ' The name attribute appears twice and only its first value is kept, which gives three
        ' entries; an attribute with an empty value is kept as "".
        Dim attrs As Hashtable = GetAttributes("<field name=""title"" type=""text"" name=""other"" empty="""" />")
        Assert.Equal(3, attrs.Count)
        Assert.Equal("title", attrs("name"))
        Assert.Equal("text", attrs("type"))
        Assert.Equal("", attrs("empty"))
    End Sub

    <Fact>
    Public Sub ModuleScriptsAreRegisteredOnThePage()
        Dim pmc As New PortalModuleBase
        pmc.Page = New Page
        ' Form scripts register only "xmod_toggleInfoVisibility"; the display scripts add
        ' "XMod_StartupScript".
        RegisterFormScripts(pmc)
        Assert.True(pmc.Page.ClientScript.IsStartupScriptRegistered(GetType(Page), "xmod_toggleInfoVisibility"))
        Assert.False(pmc.Page.ClientScript.IsStartupScriptRegistered(GetType(Page), "XMod_StartupScript"))
#Disable Warning BC40000
        RegisterDisplayScripts(pmc)
#Enable Warning BC40000
        Assert.True(pmc.Page.ClientScript.IsStartupScriptRegistered(GetType(Page), "XMod_StartupScript"))
    End Sub

    <Fact>
    Public Sub ControlTreeIsSearchedAndListed()
        ' The tree is root > (lbl, inner > txt), so finding txt requires searching below the
        ' direct children.
        Dim root As New Panel With {.ID = "root"}
        Dim inner As New Panel With {.ID = "inner"}
        Dim box As New TextBox With {.ID = "txt"}
        root.Controls.Add(New Label With {.ID = "lbl"})
        root.Controls.Add(inner)
        inner.Controls.Add(box)

        Assert.Same(box, GetControlRecursive(root, "txt"))
        Assert.Null(GetControlRecursive(root, "none"))

        ' GetAllControls appends depth-first, with a parent before its children and siblings in
        ' order: root, lbl, inner, txt.
        Dim al As New ArrayList
        GetAllControls(root, al)
        Assert.Equal(New Object() {root, root.Controls(0), inner, box}, al.ToArray())
    End Sub

    <Fact>
    Public Sub FeedDatesAreConverted()
        ' The RDF date carries a +02:00 offset yet still gives 15:14, so the offset is not
        ' applied, and missing seconds become 0. Inputs without the expected time parts give
        ' Date.MinValue instead of throwing.
        Assert.Equal(#6/5/2004 3:14:17 PM#, ConvertRssDate("Sat, 05 Jun 2004 15:14:17 GMT"))
        Assert.Equal(#6/5/2004 3:14:00 PM#, ConvertRdfDate("2004-06-05T15:14+02:00"))
        Assert.Equal(Date.MinValue, ConvertRssDate("05 Jun 2004"))
        Assert.Equal(Date.MinValue, ConvertRdfDate("2004-06-05"))
    End Sub

    <Fact>
    Public Sub LocalizedDatesFollowTheGivenCulture()
        ' en-GB reads the day first, so 31/12/2004 is valid there, while under en-US 31 would be
        ' the month. CDate_Localized throws FormatException when the text does not fit the
        ' culture.
        Dim british As New CultureInfo("en-GB")
        Assert.True(IsDate_Localized("31/12/2004", british))
        Assert.False(IsDate_Localized("31/12/2004", New CultureInfo("en-US")))
        Assert.Equal(#12/31/2004#, CDate_Localized("31/12/2004", british))
        Assert.Throws(Of FormatException)(Function() CDate_Localized("12/31/2004", british))
    End Sub

    <Fact>
    Public Sub ServerControlToHtmlRendersTheControl()
        Assert.Equal("<span id=""lbl"">Hi</span>", ServerControlToHtml(New Label With {.ID = "lbl", .Text = "Hi"}))
    End Sub

    <Fact>
    Public Sub HeadScriptIsAddedOnce()
        Dim page As New Page
        ' The head is found by the ID "phDNNHead".
        Dim head As New PlaceHolder With {.ID = "phDNNHead"}
        page.Controls.Add(head)

        RegisterHeadScript("forms", "<script src=""/js/forms.js""></script>", page)
        RegisterHeadScript("forms", "<script src=""/js/forms.js""></script>", page)

        ' After registering key "forms" twice, the head must hold exactly two controls.
        ' IsScriptFileInHead finds the script by its file name.
        Assert.Equal(2, head.Controls.Count)
        Assert.True(IsScriptFileInHead("forms.js", page))
        Assert.False(IsScriptFileInHead("lists.js", page))

        ' The page has no phDNNHead, so registering adds nothing and does not throw.
        Dim bare As New Page
        RegisterHeadScript("forms", "<script src=""/js/forms.js""></script>", bare)
        Assert.Equal(0, bare.Controls.Count)
        Assert.False(IsScriptFileInHead("forms.js", bare))
    End Sub

    <Fact>
    Public Sub DatabaseValuesAreQualifiedAndFixed()
        ' DBQualify puts the owner in front of the bracketed qualifier and name. DBFix doubles
        ' single quotes. By default it drops "%" and keeps "*"; with True it keeps "%" and drops
        ' "*". Nothing gives "".
        Assert.Equal("dbo.[xmod_Forms]", Helpers.DBQualify("dbo.", "xmod_", "Forms"))
        Assert.Equal("O''Brien 50*", Helpers.DBFix("O'Brien 50%*"))
        Assert.Equal("O''Brien 50%", Helpers.DBFix("O'Brien 50%*", True))
        Assert.Equal("", Helpers.DBFix(Nothing))
    End Sub

End Class
