Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security

Namespace XMod

  Public Module Functions

    'Loads the supplied list control with the names and ids of the roles in the specified portal.
    Public Sub LoadRolesListControl(ByRef lst As ListControl, ByVal PortalId As Integer)
      ' Load list control with role data
      Dim rc As New RoleController
      Dim rcInfo As RoleInfo
      Dim roles As ArrayList

      lst.Items.Clear()
      roles = rc.GetPortalRoles(PortalId)    ' Get Roles
      If Not roles Is Nothing AndAlso roles.Count > 0 Then
        For Each rcInfo In roles
          lst.Items.Add(New ListItem(rcInfo.RoleName, CStr(rcInfo.RoleID)))
        Next
      End If

    End Sub

    'Creates a delimited roles list from the selected items in the supplied list control
    Public Function CreateRolesList(ByVal lst As ListControl, Optional ByVal Delimiter As String = ";") As String
      Dim sbRoles As New StringBuilder
      Dim item As ListItem

      For Each item In lst.Items
        If item.Selected Then
          sbRoles.Append(item.Value + Delimiter)
        End If
      Next

      Return sbRoles.ToString.TrimEnd(CChar(Delimiter))

    End Function

    'Selects all items in the supplied list control that the specified user is a member of
    Public Sub SelectUserRolesInList(ByRef lst As ListControl, ByVal UserId As Integer, ByVal PortalId As Integer)
      ' Selects all items in the supplied list control that the specified user is a member of
      Dim xmodUser As UserInfo = UserController.GetUser(PortalId, UserId, False)
      Dim item As ListItem

      For Each item In lst.Items
        If (PortalSecurity.IsInRole(item.Text)) Then
          item.Selected = True
        Else
          item.Selected = False
        End If
      Next

    End Sub

    'Selects the items in the supplied list control that are included in the RolesList parameter 
    Public Sub SelectRolesFromList(ByRef lst As ListControl, ByVal RolesList As String, Optional ByVal RoleListDelimiter As String = ";")
      ' Selects the items in the supplied list control included in the RolesList parameter 
      Dim roles As String() = RolesList.Split(CChar(RoleListDelimiter))
      Dim totalRoles As Integer
      If roles Is Nothing Then
        totalRoles = 0
      Else
        totalRoles = roles.Length
      End If
      Dim item As ListItem
      Dim x As Integer

      With lst
        For Each item In .Items
          If totalRoles = 0 Then
            item.Selected = False
          Else
            item.Selected = False
            For x = 0 To totalRoles - 1
              If item.Value = roles(x) Then
                item.Selected = True
              End If
            Next
          End If
        Next
      End With

    End Sub

    'Returns true if the current user is in one of the specified roles and false if the user isn't
    Public Function UserIsInRoles(ByVal RolesList As String, ByVal UserId As Integer, ByVal PortalId As Integer, Optional ByVal RoleListDelimiter As String = ";") As Boolean
      ' Returns true if the current user is in one of the specified roles and false if the user isn't

      ' If the roles list is nothing or empty, deny
      If RolesList Is Nothing OrElse RolesList.Length = 0 Then
        Return False
      End If

      ' Init
      Dim rc As New RoleController
      Dim role As RoleInfo
      Dim roles As String() = RolesList.Split(CChar(RoleListDelimiter))
      Dim x As Integer

      ' Check length of roles
      If roles Is Nothing OrElse roles.Length = 0 Then
        Return False
      End If

      ' Get role names
      Dim sbRoleNames As New StringBuilder
      For x = 0 To roles.Length - 1
        If IsNumeric(roles(x)) Then
          role = rc.GetRole(CInt(roles(x)), PortalId)
          If Not role Is Nothing Then
            If sbRoleNames.Length > 0 Then
              sbRoleNames.Append(";")
            End If
            sbRoleNames.Append(role.RoleName)
          End If
        End If
      Next

      ' Check if user is in role
      Return (PortalSecurity.IsInRoles(sbRoleNames.ToString))

    End Function

    'Returns true if the current user is in one of the specified role names and false if the user isn't
    Public Function UserIsInRolesByRoleName(ByVal RolesList As String, Optional ByVal RoleListDelimiter As String = ";") As Boolean
      ' Returns true if the current user is in one of the specified roles and false if the user isn't

      ' If the roles list is nothing or empty, deny
      If RolesList Is Nothing OrElse RolesList.Length = 0 Then
        Return False
      End If

      ' DNN wants the delimter to be set to ";", so we must replace the current delim
      ' with ";" before calling the dnn IsInRoles function
      If RoleListDelimiter <> ";" Then
        RolesList = RolesList.Replace(RoleListDelimiter, ";")
      End If

      ' Check if user is in role
      Return (PortalSecurity.IsInRoles(RolesList))

    End Function

    'Truncates the InputStr to the MaxLength (percent wildcard adjusts for the appended ellipsis)
    Public Function TruncateString(ByVal InputStr As String, ByVal MaxLength As Integer, _
        Optional ByVal bToNearestWord As Boolean = True, Optional ByVal EllipsesChar As String = "...") As String
      ' Truncates the InputStr to the MaxLength (percent wildcard adjusts for the appended ellipsis)

      ' If InputStr is nothing, blank it out
      If InputStr Is Nothing Then InputStr = ""

      ' Check length of input str; if string to small, just return it
      If InputStr.Length <= MaxLength Then Return InputStr

      ' Adjust length for ellipses
      MaxLength -= (EllipsesChar.Length)
      If MaxLength < 1 Then MaxLength = 1

      Dim tempstring As String = InputStr.Substring(0, MaxLength - 1)
      If Not bToNearestWord Then Return tempstring + EllipsesChar

      Dim lastspace As Integer = tempstring.LastIndexOf(" ")

      If lastspace < 0 Then Return tempstring + EllipsesChar
      Return tempstring.Substring(0, lastspace).TrimEnd(" "c) + EllipsesChar

    End Function

    'Posts data to a URL and returns the text returned by the server
    Public Function PostData(ByVal url As String, ByVal params As String) As String
      'Posts data to a URL and returns the text returned by the server

      ' Build some temp variables to hold our data.
      Dim ResponseString As String = ""
      Dim writer As StreamWriter = Nothing

      ' Instantiate a new httpwebrequest object whose target is url
      Dim Request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
      'Set request properties
      Request.Method = "POST"
      Request.ContentLength = params.Length
      Request.ContentType = "application/x-www-form-urlencoded"
      Request.KeepAlive = False

      Try
        ' Connect to the remote server
        writer = New StreamWriter(Request.GetRequestStream)
        ' Send the data to the webserver
        writer.Write(params)
      Catch ex As Exception
        Return ex.Message
      Finally
        If writer IsNot Nothing Then writer.Close()
      End Try

      ' Obtain the 'Response' object and get the response stream.
      Dim Response As HttpWebResponse = CType(Request.GetResponse, HttpWebResponse)

      ' Build up a response string
      Dim reader As New StreamReader(Response.GetResponseStream)
      ResponseString = reader.ReadToEnd

      ' Close the resposne stream
      reader.Close()
      writer.Close()

      ' Return
      Return ResponseString

    End Function

    'Returns a collection of Name-Value pairs in the specified XML
    Public Function GetAttributes(ByVal InputStr As String) As Hashtable
      ' Returns a collection of Name-Value pairs in the specified XML

      ' Init
      Dim name As String
      Dim value As String
      Dim alHash As New Hashtable
      Dim PropertyImports As MatchCollection

      ' Load each anchor element; add all properties to a hashtable
      PropertyImports = System.Text.RegularExpressions.Regex.Matches(InputStr, "(\w+)=""([^""]*)""")
      For Each m As Match In PropertyImports
        name = m.Groups(1).Value
        value = m.Groups(2).Value
        If Not alHash.ContainsKey(name) Then
          alHash.Add(name, value)
        End If
      Next

      ' Return
      Return alHash

    End Function

    <Obsolete("This method is no longer used by XMod")> _
    Public Sub RegisterDisplayScripts(ByVal pmc As DotNetNuke.Entities.Modules.PortalModuleBase)
      ' Registers the client javascript used to toggle panel visibility

      If Not pmc.Page.ClientScript.IsStartupScriptRegistered("XMod_StartupScript") Then

        Dim sbScript As New StringBuilder(256)

        sbScript.Append("<script language=""javascript"" type=""text/javascript"">" + vbCrLf)

        sbScript.Append("  function XMod_SetToggleVisibility(objLink, defaultState) {" + vbCrLf)
        sbScript.Append("    var objectID = objLink.id;" + vbCrLf)
        sbScript.Append("    var nStart = objectID.indexOf(""xmod_lnkToggle_"")" + vbCrLf)
        sbScript.Append("    if (nStart >= 0) {" + vbCrLf)
        sbScript.Append("      var NewObjectID = objectID.substring(0, nStart);" + vbCrLf)
        sbScript.Append("      NewObjectID += ""xmod_pnlToggle_"";" + vbCrLf)
        sbScript.Append("      NewObjectID += objectID.substring(nStart + 15, objectID.length);" + vbCrLf)
        sbScript.Append("      var object = document.getElementById(NewObjectID);" + vbCrLf)
        sbScript.Append("      try {" + vbCrLf)
        sbScript.Append("        if (object.style.display == 'none') {" + vbCrLf)
        sbScript.Append("          object.style.display = 'block';}" + vbCrLf)
        sbScript.Append("        else {" + vbCrLf)
        sbScript.Append("          object.style.display = 'none';}" + vbCrLf)
        sbScript.Append("      }" + vbCrLf)
        sbScript.Append("      catch (errMsg) {" + vbCrLf)
        sbScript.Append("        object.style.display = defaultState;" + vbCrLf)
        sbScript.Append("      }" + vbCrLf)
        sbScript.Append("    }" + vbCrLf)
        sbScript.Append("  }" + vbCrLf)

        sbScript.Append("</script>")
        pmc.Page.ClientScript.RegisterStartupScript(pmc.Page.GetType, "XMod_StartupScript", sbScript.ToString)

      End If

    End Sub

    ' Registers the client javascript used to toggle info panel visibility
    Public Sub RegisterFormScripts(ByVal pmc As DotNetNuke.Entities.Modules.PortalModuleBase)
      If Not pmc.Page.ClientScript.IsStartupScriptRegistered("xmod_toggleInfoVisibility") Then

        Dim sbScript As New StringBuilder(256)

        sbScript.Append("<script type=""text/javascript"" language=""javascript"">" + vbCrLf)

        sbScript.Append("  function XMod_SetInfoVisibility(objLink, defaultState, openCaption, closeCaption) {" + vbCrLf)
        sbScript.Append("    var objectID = objLink.id;" + vbCrLf)
        sbScript.Append("    var nStart = objectID.indexOf(""xmod_lnkInfo_"")" + vbCrLf)
        sbScript.Append("    if (nStart >= 0) {" + vbCrLf)
        sbScript.Append("      var NewObjectID = objectID.substring(0, nStart);" + vbCrLf)
        sbScript.Append("      NewObjectID += ""xmod_pnlInfo_"";" + vbCrLf)
        sbScript.Append("      NewObjectID += objectID.substring(nStart + 13, objectID.length);" + vbCrLf)
        sbScript.Append("      var object = document.getElementById(NewObjectID);" + vbCrLf)
        sbScript.Append("      try {" + vbCrLf)
        sbScript.Append("        if (object.style.display == 'none') {" + vbCrLf)
        sbScript.Append("          object.style.display = 'block';}" + vbCrLf)
        sbScript.Append("        else {" + vbCrLf)
        sbScript.Append("          object.style.display = 'none';}" + vbCrLf)
        sbScript.Append("      }" + vbCrLf)
        sbScript.Append("      catch (errMsg) {" + vbCrLf)
        sbScript.Append("        object.style.display = defaultState;" + vbCrLf)
        sbScript.Append("      }" + vbCrLf)
        sbScript.Append("    }" + vbCrLf)
        sbScript.Append("  }" + vbCrLf)

        sbScript.Append("</script>")
        pmc.Page.ClientScript.RegisterStartupScript(pmc.Page.GetType, "xmod_toggleInfoVisibility", sbScript.ToString)

      End If

    End Sub

    ' Recursions down the control tree to find the control matching the id
    Public Function GetControlRecursive(ByVal parent As Control, ByVal id As String) As Control
      ' Recursions down the control tree to find the control matching the id
      For Each ctrl As Control In parent.Controls
        If ctrl.ID = id Then
          Return ctrl
        ElseIf ctrl.Controls.Count > 0 Then
          Dim foundCtrl As Control = GetControlRecursive(ctrl, id)
          If Not foundCtrl Is Nothing Then
            Return foundCtrl
          End If
        End If
      Next
      Return Nothing
    End Function

    Public Sub GetAllControls(ByVal ctrlParent As Control, ByRef al As ArrayList)
      ' Recursively adds each control in the tree to an Arraylist

      ' Add control to ArrayList
      al.Add(ctrlParent)

      ' Add each child control
      Dim ctrl As Control
      If Not ctrlParent.Controls Is Nothing Then
        If ctrlParent.Controls.Count > 0 Then
          For Each ctrl In ctrlParent.Controls
            GetAllControls(ctrl, al)
          Next
        End If
      End If

    End Sub

    ' Converts an RSS date in RFC 822 format (Sat, 05 Jun 2004 15:14:17 GMT) into system date
    Public Function ConvertRssDate(ByVal RssDate As String) As DateTime
      ' Converts an RSS date in RFC 822 format (Sat, 05 Jun 2004 15:14:17 GMT) into system date

      Dim strRegEx As String = "(?i:(?<weekday>mon|tue|wed|thu|fri|sat|sun),\s*(?<day>\d\d)\s*(?<month>Jan|Feb|Mar|Apr|May|Jun|Jul|Aug|Sep|Oct|Nov|Dec)\s*(?<year>\d{2,4})\s*(?<time>\d\d:\d\d\:\d\d).*)"

      If Regex.IsMatch(RssDate, strRegEx) Then

        Dim m As Match = Regex.Match(RssDate, strRegEx)
        Dim uscorrect As String = m.Groups.Item("day").Value & " " & _
          m.Groups.Item("month").Value & " " & _
          m.Groups.Item("year").Value & " " & _
          m.Groups.Item("time").Value

        Dim UsCultureInfo As New System.Globalization.CultureInfo("en-US", False)
        Return DateTime.Parse(uscorrect, UsCultureInfo)

      Else

        Return Nothing

      End If

    End Function

    ' Converts an RDF date (2004-06-05T15:14) into system date
    Public Function ConvertRdfDate(ByVal RdfDate As String) As DateTime

      Dim strRegEx As String = "(?i:\s*(?<year>\d{4})-(?<month>\d{2})-(?<day>\d{2})T(?<time>\d\d:\d\d).*)"

      If Regex.IsMatch(RdfDate, strRegEx) Then

        Dim m As Match = Regex.Match(RdfDate, strRegEx)
        Dim uscorrect As String = m.Groups.Item("month").Value & "/" & _
          m.Groups.Item("day").Value & "/" & _
          m.Groups.Item("year").Value & " " & _
          m.Groups.Item("time").Value & ":00"

        Dim UsCultureInfo As New System.Globalization.CultureInfo("en-US", False)
        Return DateTime.Parse(uscorrect, UsCultureInfo)

      Else

        Return Nothing

      End If

    End Function

    Public Function IsDate_Localized(ByVal TestDate As String, _
        Optional ByVal Culture As System.Globalization.CultureInfo = Nothing) As Boolean
      Dim c As System.Globalization.CultureInfo
      If Culture Is Nothing Then c = System.Globalization.CultureInfo.CurrentCulture Else c = Culture

      ' Takes a string as input and determines if the string is a valid date based on the current culture or CultureInfo that is supplied
      Try
        Dim d As DateTime = DateTime.Parse(TestDate, c)
        Return True
      Catch ex As Exception
        Return False
      End Try

    End Function

    Public Function CDate_Localized(ByVal TestDate As String, _
        Optional ByVal Culture As System.Globalization.CultureInfo = Nothing) As DateTime
      Dim c As System.Globalization.CultureInfo
      If Culture Is Nothing Then c = System.Globalization.CultureInfo.CurrentCulture Else c = Culture

      ' Gets a date from the input string based on the current or supplied Culture
      Return DateTime.Parse(TestDate, c)

    End Function

    Public Function ServerControlToHtml(ByVal ctrl As Control) As String
      ' Gets the html contained in the control
      ' This can be used to put any control onto a page by first set its properties,
      'then capturing its html with this function, then printing the temp html string
      'to any place on the page desired.

      Dim sb As New StringBuilder
      Dim tw As New StringWriter(sb)
      Dim hw As New HtmlTextWriter(tw)
      ctrl.RenderControl(hw)
      Return sb.ToString

    End Function

    ' Adds a script element to the <head> section of the DNN page
    Public Sub RegisterHeadScript(ByVal ScriptID As String, ByVal Script As String, ByVal TargetPage As Page)
      ' Adds a script element to the <head> section of the DNN page
      ' This method is modeled on the material in "Protected Sub Register_ClientScript(byVal ScriptPath As String)"
      'of the \DesktopModules\Admin\Portals\Signup.ascx.vb code module

      Dim phDNNHead As Control = TargetPage.FindControl("phDNNHead")
      Dim strCheckForScript As String = "<!-- XMOD ScriptID: " + ScriptID + " -->"

      If Not phDNNHead Is Nothing Then

        Dim blnPresent As Boolean = False

        For Each ctrl As Control In phDNNHead.Controls
          If TypeOf (ctrl) Is LiteralControl Then
            If CType(ctrl, LiteralControl).Text.IndexOf(strCheckForScript) >= 0 Then
              blnPresent = True
              Exit For
            End If
          End If
        Next

        If Not blnPresent Then
          ' Add script element to Head if not present
          phDNNHead.Controls.Add(New LiteralControl(strCheckForScript + vbCrLf))
          phDNNHead.Controls.Add(New LiteralControl(Script + vbCrLf))
        End If

      End If

    End Sub

    ' Returns true if the script file is listed in the head section
    Public Function IsScriptFileInHead(ByVal ScriptFileName As String, ByVal TargetPage As Page) As Boolean
      ' Returns true if the script file is listed in the head section

      Dim phDNNHead As Control = TargetPage.FindControl("phDNNHead")

      If Not phDNNHead Is Nothing Then

        Dim strHTML As String
        Dim blnPresent As Boolean = False

        For Each ctrl As Control In phDNNHead.Controls
          If TypeOf (ctrl) Is LiteralControl Then
            strHTML = CType(ctrl, LiteralControl).Text
            If Regex.IsMatch(strHTML, "<script\b") Then
              If strHTML.IndexOf(ScriptFileName) > 0 Then Return True
            End If
          End If
        Next

      End If

      Return False

    End Function

  End Module

  Namespace Common

    Public MustInherit Class Helpers

      Public Shared Function DBQualify(ByVal owner As String, ByVal qualifier As String, ByVal obj As String) As String
        Return String.Format("{0}[{1}{2}]", owner, qualifier, obj)
      End Function

      Public Shared Function DBFix(ByVal val As String) As String
        Return DBFix(val, False)
      End Function

      Public Shared Function DBFix(ByVal val As String, ByVal wildCard As Boolean) As String
        'handle quotes to prevent sql-injection
        If val Is Nothing Then val = ""
        val = val.Replace("'", "''")
        'get rid of wildcards inserted by user
        val = val.Replace("%", "")
        'optionally change the user's wildcard to db wildcard char
        If wildCard Then val = val.Replace("*", "%")
        Return val
      End Function

    End Class

  End Namespace

End Namespace
